' Shows the book's local-table records in worksheet cells, keeps field ranges and stored picture
' or link positions in step when rows or columns shift, finds which table field covers a cell
' range, and applies lock, hide and sheet-protection state. ShowData_match gets its rows from
' ShowData_getRs, maps each field to a cell block with GetXlRngOnFld_, and writes through
' m_oOperator. Fields are unmerged before that write and merged again after it. AdjustDtRng and
' AdjustRng_ move field bounds on one sheet and can rewrite r or c in case_pic and case_link.
' AfterClose deletes every kk row from the fixed case tables and from each table's local table,
' then removes the working directory. ProtectBook and UnProtectBook share protection state through
' m_sSheetIdsProtected or m_bBookProtected, depending on m_oOperator.IsEqualOrGreaterExcel2013.
Imports CLDBCommon
Imports ObtaTor
Imports Microsoft.VisualBasic.FileIO

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Builds the cell block for a slice of field f. In horizontal style the records run down the
    ''' rows and the block keeps the field's full column width. In vertical style startRn and rnNum
    ''' pick columns and the block keeps the full row height. Any other style offsets rows by
    ''' startRn/rnNum and columns by startCn/cnNum. Example (horizontal): f.Rng rows 10..20, startRn
    ''' 3, rnNum 2 gives rows 12..13.
    ''' </summary>
    Private Function GetXlRngOnFld_(ByRef f As XlField, ByVal style As CESEnum_TabStyle, Optional ByVal rnNum As Integer = 0, _
                                    Optional ByVal startRn As Integer = 1, Optional ByVal cnNum As Integer = 0, _
                                    Optional ByVal startCn As Integer = 1) As XlRng
        GetXlRngOnFld_ = New XlRng
        Dim r1 As Integer
        Dim r2 As Integer
        Dim c1 As Integer
        Dim c2 As Integer
        With GetXlRngOnFld_
            If style = CESEnum_TabStyle.esTabHorizen Then
                r1 = f.Rng.r1 + startRn - 1
                r2 = r1 + rnNum - 1
                c1 = f.Rng.c1
                c2 = f.Rng.c2
            ElseIf style = CESEnum_TabStyle.esTabVertical Then
                ' Vertical tables lay records across columns, so the record offset and record
                ' count are applied to columns here.
                c1 = f.Rng.c1 + startRn - 1
                c2 = c1 + rnNum - 1
                r1 = f.Rng.r1
                r2 = f.Rng.r2
            Else
                r1 = f.Rng.r1 + startRn - 1
                r2 = r1 + rnNum - 1
                c1 = f.Rng.c1 + startCn - 1
                c2 = c1 + cnNum - 1
            End If
            .SetRng(r1, c1, r2, c2, f.sheetId)
        End With

    End Function

    ''' <summary>
    ''' Writes every valid field of t from the local table into its worksheet block. flds limits the
    ''' columns that are read. formulaFlds and lockFlds are comma lists of field names, matched
    ''' case-insensitively by InList_.
    ''' </summary>
    Private Sub ShowData_match(ByRef t As XlTable, _
                                Optional ByVal callOnOpenCase As Boolean = False _
                                , Optional ByVal flds As String = "" _
                                , Optional ByVal withmark As Boolean = False _
                                , Optional ByVal formulaFlds As String = "" _
                                , Optional ByVal lockFlds As String = "" _
                                , Optional ByVal isCleared As Boolean = False _
                                , Optional ByVal isNullLock As Boolean = False _
                                , Optional ByVal isUnLock As Boolean = False _
                                , Optional ByVal appendUpdStack As Boolean = False)
        Dim rs As IESRecordset
        Dim vData As Object(,)
        Dim fldNum As Integer
        Dim fType As CESEnum_BaseType
        Dim rCount As Integer
        Dim rn As Integer
        Dim rnSpan As Integer
        Dim r As Integer
        Dim c As Integer
        Dim hasLockFml As Boolean
        Dim isFml As Boolean
        Dim isL As Boolean
        Dim isUnL As Boolean
        Dim rtfv As Object
        Dim fi As Integer
        Dim startFi As Integer
        Dim rstatus As Boolean
        Dim startr As Integer
        Dim startc As Integer
        Dim num As Integer
        Dim bOneTime As Boolean
        Dim f As XlField
        Dim rng As XlRng
        Dim vStyle As CESEnum_TabStyle
        Dim fname As String
        Dim oPicFN As String
        Dim rn_min As Integer
        Dim rn_max As Integer
        Dim onlyLocateLastCell As Boolean
        ' Reads rn first (and cn for one-time tables), ordered by rn or rn,cn. For one-time
        ' tables, rn_min and rn_max come back holding the minimum and maximum cn, not rn.
        rs = ShowData_getRs(t, flds, withmark, True, rn_min, rn_max, "")
        Using rs
            With rs
                ' Exiting inside Using still disposes rs. The value cache has not been set yet at
                ' this point, so nothing is left behind.
                If .eof Then Exit Sub
                ' Recordset column 0 is rn, and for one-time tables column 1 is cn, so data fields
                ' start at index 1 or 2.
                startFi = IIf(t.Style = CESEnum_TabStyle.esTabOneTime, 2, 1)
                fldNum = .fieldCount '不检查sys_fields,按数据表的字段,因为有可能数据库多加了一个字段.
                ' vData is indexed (field, row), so vData(0, r) is the rn of row r.
                vData = .GetRows(0, 0, False)
                vStyle = t.Style
                rCount = .rowCount
                startr = vData(0, 0)
                If startr = 0 Then startr = 1 '兼容0.1测试版本的数据
                ' Because rows are sorted by rn first, the first and last rows hold the smallest
                ' and largest rn. Gaps are included in the span, so rn values 3 and 7 give rnSpan
                ' 5.
                rnSpan = vData(0, rCount - 1) - vData(0, 0) + 1
                If vStyle = CESEnum_TabStyle.esTabOneTime Then
                    ' One-time tables spread records over a block of columns. For example, cn
                    ' values 2..4 give startc 2 and num 3.
                    startc = rn_min
                    num = rn_max - rn_min + 1
                Else
                    num = 1
                End If
                ' A single row, or a block of exactly one cell, takes the single-cell write path
                ' below. The bulk value cache is only filled for the multi-cell path and is
                ' cleared after the loop.
                onlyLocateLastCell = (rCount = 1 OrElse rnSpan * num = 1)
                If Not onlyLocateLastCell Then
                    Me.m_oOperator.SetTableValsCache(vData)
                End If
                ' Formula locking is passed to the writes only when a case is being opened. It is
                ' also off when LockFormula is set together with the formula setting chosen by
                ' IsReadonly.
                hasLockFml = callOnOpenCase And Not (m_oTmpProp.LockFormula AndAlso IIf(IsReadonly, m_oTmpProp.CalculationFormula, m_oTmpProp.CalculationFormulaUpd))
                ' Fields are looked up by recordset column name. A name that t does not have, or a
                ' field whose Status is false, jumps to Sk_1, which also skips the merge handling.
                For fi = startFi To fldNum - 1
                    fname = .fieldName(fi)
                    f = t.Item(fname)
                    rstatus = Not (f Is Nothing)
                    If rstatus Then rstatus = f.Status '必须要有效
                    If Not rstatus Then GoTo Sk_1
                    fType = f.BaseType
                    isFml = InList_(fname, formulaFlds)
                    If Len(lockFlds) > 0 Then
                        isL = InList_(fname, lockFlds)
                    Else
                        isL = False
                    End If
                    ' With isUnLock set, every written field is unlocked except those named in
                    ' lockFlds.
                    isUnL = isUnLock And Not isL
                    ' Picture, web-link, special and URL fields need per-record work before the
                    ' bulk write. The picture or link is refreshed for each cell, and for image
                    ' paths the stored value becomes the hash of the file name returned in oPicFN,
                    ' so the cell gets the hash instead of the path.
                    If fType = CESEnum_BaseType.esBaseImagePath Or fType = CESEnum_BaseType.esBaseWebLink Or f.FldSpecial _
                    Or f.isUrl Then
                        '注:如果上面能定位到独立的rn,则这里可以直接按 rn来定位

                        For r = 0 To rCount - 1
                            rn = vData(0, r)
                            If vStyle = CESEnum_TabStyle.esTabOneTime Then
                                c = vData(1, r)
                            End If
                            ' An old picture is cleared from its cell first, unless isCleared says
                            ' the caller has already done so.
                            If fType = CESEnum_BaseType.esBaseImagePath AndAlso Not isCleared Then
                                rng = GetXlRngOnFld_(f, vStyle, 1, rn, 1, c)
                                Me.Rule_clearRng(0, rng, False, True, True, False, False, False)
                            End If
                            rtfv = vData(fi, r)
                            oPicFN = ""
                            Rule_refreshPicOrLink(t, f, CStr(rtfv), rn, c, oPicFN)
                            If f.FldSpecial Then
                                Rule_refreshFldSpecial(t, f, rn, c)
                            End If
                            If fType = CESEnum_BaseType.esBaseImagePath Then
                                vData(fi, r) = Me.m_oOperator.GetFileHashCode(oPicFN)
                            Else
                                vData(fi, r) = rtfv
                            End If
                        Next
                    End If

                    ' The block covers rnSpan records from startr, plus num columns from startc
                    ' for one-time tables. Example (horizontal): field rows 10..30, startr 1,
                    ' rnSpan 5 gives rows 10..14.
                    rng = GetXlRngOnFld_(f, vStyle, rnSpan, startr, num, startc)

                    ' Values are written into unmerged cells, and SetMerge restores the merge
                    ' after the write.
                    If f.isMerge Then '合并单元格,需还原
                        UnMerge(vStyle, f)
                    End If

                    ' Per-value one-time handling is turned off when opening a case or when
                    ' formulas are locked.
                    bOneTime = Not (callOnOpenCase OrElse m_oTmpProp.LockFormula)
                    If onlyLocateLastCell Then
                        ' The single-cell write always treats empty values as locked.
                        isNullLock = True
                        ' The lockFlds lock is applied only when opening a case or when the
                        ' field's link mode is web.
                        m_oOperator.setRngVal_1(vData(fi, 0), rng.sheetIdx, rng.r1, rng.c1, fType, hasLockFml, _
                                                 isFml, (callOnOpenCase Or f.LinkType = Enum_LinkType.LINK_MODE_Web) And isL, isNullLock, isUnL)
                        ' With appendUpdStack set, the written area is recorded for the shared
                        ' document through ProcFldChangeForShareDoc.
                        If appendUpdStack Then
                            ProcFldChangeForShareDoc(rng.r1, rng.c1, rng.r1, rng.c1, f, t, Nothing)
                        End If
                    Else
                        m_oOperator.SetRngVal_n_(rng.sheetIdx, rng.r1, rng.c1, rng.r2, rng.c2, fi, _
                                vStyle, fType, True, f.l, hasLockFml, _
                                isFml, (callOnOpenCase Or f.LinkType = Enum_LinkType.LINK_MODE_Web) And isL, _
                                startr, startc, Not f.isLock, _
                                isNullLock, isUnL, bOneTime)
                        If appendUpdStack Then
                            ProcFldChangeForShareDoc(rng.r1, rng.c1, rng.r2, rng.c2, f, t, Nothing)

                        End If
                    End If
                    If f.isMerge Then  '合并单元格,需还原
                        SetMerge(f)
                    End If
Sk_1:

                Next
                m_oOperator.ClearTableValsCache()

            End With
        End Using

    End Sub
    ''' <summary>
    ''' Selects this book's rows (kk = m_sKk, plus mark = 1 when withmark) from t's local table.
    ''' When flds is empty, t.FldsList is used.
    ''' </summary>
    Private Function ShowData_getRs(ByRef t As XlTable, Optional ByVal flds As String = "", Optional ByVal withmark As Boolean = False _
                                    , Optional ByVal getRn As Boolean = False _
                                    , Optional ByRef minCn As Integer = 0, Optional ByRef maxCn As Integer = 0, _
                                    Optional ByVal orderBy As String = "") As IESRecordset
        Dim where As New cESParams
        where.SetText(0, "kk", m_sKk, False, False, Nothing)
        If withmark Then where.SetInt(1, "mark", 1, False, Nothing)
        Dim old_oraFld As Boolean
        Dim cn As Integer = t.FieldNum
        Dim orderKey As String
        Dim usedFlds As String
        Dim rs As IESRecordset
        If Len(flds) = 0 Then
            usedFlds = t.FldsList
        Else
            usedFlds = flds
        End If
        old_oraFld = False

        ' Each entry must be one prefix character followed by an integer field id, because CInt of
        ' the remainder fails otherwise. Base64 fields are selected as the constant cstBase64Desc,
        ' aliased to the original name.
        Dim strs() As String = usedFlds.Split(CChar(","))
        For i As Integer = 0 To strs.Length - 1
            If FldIsBase64(CInt(strs(i).Substring(1))) Then
                strs(i) = String.Format("'{0}' as {1}", cstBase64Desc, strs(i))
                old_oraFld = True
            End If
        Next
        ' The list is rebuilt only when at least one entry was replaced.
        If old_oraFld Then
            usedFlds = String.Join(",", strs)
        End If
        ' getRn puts rn (and cn for one-time tables) in front, which ShowData_match relies on for
        ' its column indexes. A non-empty orderBy replaces the default rn or rn,cn order.
        If t.Style <> CESEnum_TabStyle.esTabOneTime Then
            If getRn Then
                usedFlds = "rn," & usedFlds
            End If
            orderKey = "rn"
        Else
            If getRn Then
                usedFlds = "rn,cn," & usedFlds
            End If
            orderKey = "rn,cn"
        End If
        If Len(orderBy) > 0 Then orderKey = orderBy
        ' *，在最后 是因为CallOnOpenCase打开时,lt.filter 在说明中写的是 rn=14106741 and cn>0 and cn<=2
        ' 也就是说 mtoppane=2 ,要求必须放置第一行. 加上一个 *作为rn,可防止mtoppane=1 时,全1中出现000... xxx yyy的问题
        rs = m_oDbaLocal.SelectTable(t.LocalName, usedFlds, where, orderKey, Nothing, Nothing, Nothing)
        ' Gets the minimum and maximum cn under the same kk/mark filter. The where parameters bind
        ' in position order to the ? marks. If the query returns no row, minCn and maxCn keep the
        ' caller's values.
        If getRn And t.Style = CESEnum_TabStyle.esTabOneTime And Not rs.eof Then
            Dim sSql As String = "select min(cn) as c1,max(cn) as c2 from " & t.LocalName & " where kk=? "
            If withmark Then sSql = sSql & " and mark=? "
            Using rss As IESRecordset = m_oDbaLocal.ExecQuery(sSql, where, Nothing)
                If Not (rss.eof) Then
                    minCn = rss.fields(0, 0)
                    maxCn = rss.fields(1, 0)
                End If
            End Using
        End If
        Return rs
    End Function
    ''' <summary>
    ''' Matches whole items only, ignoring case, by wrapping both sides in the separator. Example:
    ''' "f2" in "F1,F2" finds ",f2," in ",f1,f2," and returns True, while "F" never matches "F1". An
    ''' empty item or list returns False.
    ''' </summary>
    Private Function InList_(ByVal itm As String, ByVal list As String, Optional ByRef spliter As String = ",") As Boolean
        If itm = "" Or list = "" Then
            InList_ = False
        Else
            Dim p As Integer
            Dim ll As String = spliter & list & spliter
            p = InStr(1, ll.ToLower, spliter & itm.ToLower & spliter)
            InList_ = p > 0
        End If
    End Function
    ''' <summary>
    ''' Gives the cell of record rn inside field f. Example (vertical): c1 5 and rn 3 give column 7.
    ''' For any other style, r and c are left as passed.
    ''' </summary>
    Private Sub GetCurrentRC_(ByRef f As XlField, ByVal style As CESEnum_TabStyle, ByVal rn As Integer, _
                              ByRef r As Integer, ByRef c As Integer)
        If style = CESEnum_TabStyle.esTabHorizen Then
            r = f.Rng.r1 + rn - 1
            c = f.Rng.c1
        ElseIf style = CESEnum_TabStyle.esTabVertical Then
            r = f.Rng.r1
            c = f.Rng.c1 + rn - 1
        End If
    End Sub
    ''' <summary>
    ''' Marks the book as expanded, then shifts the ranges of every table on sheetId by num,
    ''' starting at row or column base.
    ''' </summary>
    Private Sub AdjustDtRng(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, _
                            ByVal base As Integer, ByVal num As Integer, ByVal callOnOpenCase As Boolean) '起始值,收缩的字段数
        m_bExpended = True
        Dim tmp As XlTable
        Dim i As Integer
        For i = 1 To m_oXlTabs.Count
            tmp = m_oXlTabs.Item(i)
            If tmp.sheetId = sheetId Then
                AdjustRng_(tmp, rcFlag, base, num, callOnOpenCase)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Moves field bounds along one axis. A start bound moves only when it lies strictly after
    ''' startRc, while an end bound moves when it lies at or after it, so a field spanning startRc
    ''' stretches. Example: shift 2 at startRc 7 turns rows 5..10 into 5..12 and rows 8..9 into
    ''' 10..11.
    ''' </summary>
    Private Sub AdjustRng_(ByRef t As XlTable, ByVal flag As CESEnum_TabStyle, ByVal startRc As Integer, ByVal shift As Integer, _
                           ByVal callOnOpenCase As Boolean)
        Dim field_num As Integer
        Dim sSql As String
        Dim sSetCol As String
        Dim sUpdCol As String
        Dim sWhere As String
        Dim bAfterLast As Boolean
        Dim bUpd As Boolean
        Dim i As Integer
        field_num = t.FieldNum
        sSetCol = ""
        sUpdCol = ""
        sWhere = ""
        bUpd = False
        ' Stored picture and link positions are rewritten only for a positive shift outside case
        ' opening.
        If Not callOnOpenCase AndAlso shift > 0 Then
            bUpd = True
        End If
        With t
            If flag = CESEnum_TabStyle.esTabHorizen Then
                ' When the table ends exactly at startRc, only stored positions strictly beyond it
                ' move; otherwise positions at startRc move too.
                bAfterLast = .Rng.r2 = startRc
            Else
                bAfterLast = .Rng.c2 = startRc
            End If
            For i = 1 To field_num
                With .Item(i)
                    If flag = CESEnum_TabStyle.esTabHorizen Then
                        If .Rng.r1 > startRc Then
                            .Rng.r1 = .Rng.r1 + shift
                        End If
                        If .Rng.r2 >= startRc Then
                            .Rng.r2 = .Rng.r2 + shift
                        End If
                        If bUpd Then
                            If .BaseType = CESEnum_BaseType.esBaseWebLink OrElse .BaseType = CESEnum_BaseType.esBaseImagePath Then
                                sSetCol = "r = r + " & shift
                                sWhere = "rtfId = " & .fldId
                                ' For example, startRc 7 with bAfterLast false gives "r >= 7".
                                sWhere = sWhere & " and r >" & IIf(bAfterLast, " ", "= ") & startRc
                            End If
                        End If

                    ElseIf flag = CESEnum_TabStyle.esTabVertical Then
                        If .Rng.c1 > startRc Then
                            .Rng.c1 = .Rng.c1 + shift
                        End If
                        If .Rng.c2 >= startRc Then
                            .Rng.c2 = .Rng.c2 + shift
                        End If
                        ' In vertical mode the clause is always built, but it runs only under bUpd
                        ' below.
                        If .BaseType = CESEnum_BaseType.esBaseWebLink Or .BaseType = CESEnum_BaseType.esBaseImagePath Then
                            sSetCol = "c = c + " & shift
                            sWhere = "rtfId = " & .fldId
                            sWhere = sWhere & " and c >" & IIf(bAfterLast, " ", "= ") & startRc
                        End If
                    End If
                    If bUpd Then
                        If .BaseType = CESEnum_BaseType.esBaseWebLink OrElse .BaseType = CESEnum_BaseType.esBaseImagePath Then
                            sUpdCol = ""
                            If .BaseType = CESEnum_BaseType.esBaseImagePath Then
                                sUpdCol = "update case_pic"
                            ElseIf .BaseType = CESEnum_BaseType.esBaseWebLink Then
                                sUpdCol = "update case_link"
                            End If
                            ' Example: "update case_pic set r = r + 2 where kk = ? and rtfId = 12
                            ' and r >= 7", with kk bound to m_sKk.
                            sSql = sUpdCol & " set " & sSetCol & " where kk = ? and " & sWhere
                            Dim kkParams As New cESParams
                            kkParams.SetText(0, "kk", m_sKk, False, False, Nothing)
                            m_oDbaLocal.ExecSql(sSql, kkParams, Nothing, False, Nothing)
                        End If
                    End If
                End With
            Next
            ' The table's own bounds on the shifted axis are copied from its first field, but only
            ' when the table's style runs along that axis or is one-time.
            If flag = CESEnum_TabStyle.esTabHorizen And (.Style = CESEnum_TabStyle.esTabHorizen _
                    Or .Style = CESEnum_TabStyle.esTabOneTime) Then
                .Rng.r1 = .Item(1).Rng.r1
                .Rng.r2 = .Item(1).Rng.r2
            ElseIf flag = CESEnum_TabStyle.esTabVertical And (.Style = CESEnum_TabStyle.esTabVertical _
                    Or .Style = CESEnum_TabStyle.esTabOneTime) Then
                .Rng.c1 = .Item(1).Rng.c1
                .Rng.c2 = .Item(1).Rng.c2
            End If
            ' RecNum is recounted from the new span for horizontal and vertical tables only.
            If .Style = CESEnum_TabStyle.esTabHorizen Then
                .RecNum = .Rng.r2 - .Rng.r1 + 1
            ElseIf .Style = CESEnum_TabStyle.esTabVertical Then
                .RecNum = .Rng.c2 - .Rng.c1 + 1
            End If
        End With
    End Sub
    ''' <summary>
    ''' 判断 指定rng 是否在应用区域内
    ''' </summary>
    ''' <param name="t0">可指定表,否则在所有设计时动态表中查找</param>
    Public Function CheckCellInFld(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, _
                                   ByVal c2 As Integer, ByRef f As XlField, _
                                    Optional ByRef style As CESEnum_TabStyle = Nothing, Optional ByRef t0 As XlTable = Nothing, _
                                    Optional ByRef singleFld As Boolean = False, _
                                    Optional ByRef hasMerge As Boolean = False, Optional ByRef mergeFlds As List(Of XlField) = Nothing) _
                                    As Boolean
        ' Scans the tables on sheetId, limited to t0's local name when t0 is given, for fields
        ' that overlap the range. The first overlapping field sets f, t0, style and singleFld. A
        ' later overlap in another table ends that table's scan. hasMerge reports merged fields in
        ' the chosen table, and they are collected into mergeFlds when it is supplied.
        Dim bFind As Boolean
        Dim i, j, fieldNum As Integer
        Dim t As XlTable
        bFind = False
        singleFld = True
        For i = 1 To m_oXlTabs.Count
            t = m_oXlTabs.Item(i)
            If t0 IsNot Nothing Then
                If t.LocalName <> t0.LocalName Then Continue For
            End If
            If t.SheetId <> sheetId Then Continue For
            fieldNum = t.FieldNum
            For j = 1 To fieldNum
                With t.Item(j)
                    ' Rectangles overlap when each starts no later than the other ends. Example:
                    ' rows 3..4 against field rows 4..9 overlap.
                    If r1 <= .Rng.r2 And c1 <= .Rng.c2 And r2 >= .Rng.r1 And c2 >= .Rng.c1 Then
                        If Not bFind Then
                            '20110516 应根据应用区域来判断style
                            bFind = True
                            ' For one-time tables the style comes from the field's headmark: 1
                            ' gives horizontal, 2 gives vertical, and anything else gives
                            ' one-time.
                            If t.Style = CESEnum_TabStyle.esTabOneTime Then
                                If .headmark = 1 Then
                                    style = CESEnum_TabStyle.esTabHorizen
                                ElseIf .headmark = 2 Then
                                    style = CESEnum_TabStyle.esTabVertical
                                Else
                                    style = CESEnum_TabStyle.esTabOneTime
                                End If
                            Else
                                style = t.Style
                            End If
                            f = t.Item(j)
                            t0 = t
                            ' True only when the whole range lies inside this first field. It
                            ' stays True when nothing is found.
                            singleFld = (r1 >= .Rng.r1 And c1 >= .Rng.c1 And r2 <= .Rng.r2 And c2 <= .Rng.c2)
                        End If
                        If Not t0.Equals(t) Then Exit For
                        If .isMerge Then
                            hasMerge = True
                            If mergeFlds IsNot Nothing Then
                                mergeFlds.Add(t.Item(j))
                            Else
                                ' Without a list to fill, one merged field is enough, so the scan
                                ' of this table stops.
                                Exit For
                            End If
                        End If
                    End If
                End With
            Next
        Next
        CheckCellInFld = bFind
    End Function
    ''' <summary>
    ''' Returns the id and name of the first overlapping field. Both ByRef values are left unchanged
    ''' when nothing overlaps.
    ''' </summary>
    Public Function CheckCellInFld(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                                  ByRef fldId As Integer, ByRef fldName As String) As Boolean

        Dim f As XlField = Nothing

        CheckCellInFld = CheckCellInFld(sheetId, r1, c1, r2, c2, f, Nothing, Nothing, False, False, Nothing)

        If f IsNot Nothing Then
            fldId = f.fldId
            fldName = f.FldName
        End If
    End Function
    ''' <summary>
    ''' Resets m_sKk, deletes this kk's rows from the fixed case tables and from every table's local
    ''' table, then removes the kk working directory.
    ''' </summary>
    Friend Sub AfterClose()
        Dim bIntran As Boolean
        Dim sTabList As String
        Dim oTab As XlTable
        Dim i, n As Integer
        Try
            m_sKk = KK '关闭时，再重置

            ' A transaction is started and committed here only when none is already open. On
            ' failure, an outer transaction gets the exception rethrown, while an own one is
            ' rolled back and the error is dropped.
            bIntran = m_oDbaLocal.inTrans
            If Not bIntran Then m_oDbaLocal.BeginTrans()
            sTabList = "case_dd,case_dd_rf,case_dd_v,case_pic,case_link,case_Format"

            n = m_oXlTabs.Count()

            For i = 1 To n
                oTab = m_oXlTabs.Item(i)
                sTabList = sTabList & "," & oTab.LocalName
            Next
            F_delLocalTabBykk(sTabList)
            If Not bIntran Then
                If m_oDbaLocal.inTrans Then m_oDbaLocal.CommitTrans()
            End If
        Catch ex As Exception
            If bIntran Then Throw
            m_oDbaLocal.RollbackTrans()
        End Try

        '2014.05.23 关闭时，删除临时目录下的文件 
        If My.Computer.FileSystem.DirectoryExists(DBHelper.GetKKWkDir(g_newConnState, m_sKk)) Then
            ' Errors from deleting the directory are ignored, so closing always completes.
            Try
                My.Computer.FileSystem.DeleteDirectory(DBHelper.GetKKWkDir(g_newConnState, m_sKk), DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Deletes the rows matching kk = m_sKk from each comma-separated table name. An empty list
    ''' does nothing.
    ''' </summary>
    Private Sub F_delLocalTabBykk(ByVal tabNames As String)
        Dim i As Integer
        Dim tmpTabs() As String
        If Len(tabNames) = 0 Then Exit Sub
        Dim cp As New CLDBCommon.cESParams

        cp.SetText(0, "kk", m_sKk, False, False, Nothing)
        '2011.01.29 循环删除本地表!
        tmpTabs = Split(tabNames, ",")
        For i = 0 To UBound(tmpTabs)
            Me.m_oDbaLocal.DeleteTable(tmpTabs(i), cp, Nothing, Nothing, Nothing)
        Next

    End Sub
    Public Sub SetLock(ByVal lockFlds As String)
        SetLock_(lockFlds, CESEnum_SetPromptStyleType.esSPromptLockCell)
    End Sub
    ''' <summary>
    ''' lockFlds is a comma list of field ids, wrapped so only whole ids match. Every field of every
    ''' table is reset, so ids left out are unlocked, and an empty list unlocks all. A locked field
    ''' loses its input control (CtlType -1) unless it is hidden (-3).
    ''' </summary>
    Private Sub SetLock_(ByVal lockFlds As String, Optional ByVal setPromptStyleType As CESEnum_SetPromptStyleType = CESEnum_SetPromptStyleType.esSPromptLockCell)
        Dim i, fieldNum As Integer
        Dim t As XlTable
        Dim f As XlField
        Dim isLock As Boolean
        If Len(lockFlds) > 0 Then lockFlds = "," & lockFlds & ","
        For i = 1 To m_oXlTabs.Count
            t = m_oXlTabs.Item(i)
            fieldNum = t.FieldNum
            For j As Integer = 1 To fieldNum
                isLock = False
                f = t.Item(j)
                isLock = (InStr(lockFlds, "," & f.fldId & ",") > 0)
                f.isLock = isLock
                Me.m_oOperator.SetRngLocked(f.sheetId, f.Rng.r1, f.Rng.r2, f.Rng.c1, f.Rng.c2, isLock, t.Style = CESEnum_TabStyle.esTabFixed, setPromptStyleType)
                If isLock Then
                    If f.CtlType <> -3 Then f.CtlType = -1 '如果没有有效输入则清除原控件定义
                End If
            Next
        Next
    End Sub

    '隐藏行列
    Private Sub SetHidden_(ByVal flds As String)
        Dim usedFlds() As String
        Dim flds2() As String
        Dim i, j As Integer
        Dim tab As XlTable
        Dim fldTab As XlTable
        Dim fld As XlField
        flds2 = Split(flds, ";")
        Dim tabName As String
        Dim tabNames() As String
        For i = 0 To UBound(flds2)
            tabNames = Split(flds2(i), ":")
            tabName = "T" & tabNames(0)
            tab = m_oXlTabs.Item(tabName)
            usedFlds = Split(tabNames(1), ",")
            For j = 0 To UBound(usedFlds)
                Dim fldname = "F" & usedFlds(j)
                If tab Is Nothing Then
                    '2011.05.27 为 日常工作量事次的数据，其主要是 "T" + tabname + "_0"
                    fldTab = m_oXlTabs.Item(tabName & "_0")
                    ' When "T"+id is not a table, the field is searched in suffix tables _0, then
                    ' _1. The _2 table is taken without checking its field list.
                    If Not PubFunc.ItemExists(fldname, fldTab.FldsList, ",") Then
                        fldTab = m_oXlTabs.Item(tabName & "_1")
                        If Not PubFunc.ItemExists(fldname, fldTab.FldsList, ",") Then
                            fldTab = m_oXlTabs.Item(tabName & "_2")
                        End If
                    End If
                Else
                    fldTab = tab
                End If
                fld = fldTab.Item(fldname)
                fld.isHidden = True
                Me.m_oOperator.SetRngHidden(fld.sheetId, fld.Rng.r1, fld.Rng.r2, fld.Rng.c1, fld.Rng.c2, fldTab.Style = CESEnum_TabStyle.esTabFixed, False)
                fld.CtlType = -3
                If fld.BaseType = CESEnum_BaseType.esBaseImagePath Then
                    PubFunc.AppItemToList(usedFlds(j), m_sHiddenFlds, ",", False)
                End If

            Next
        Next

    End Sub
    ''' <summary>
    ''' Clears the cell values of every field whose id is not in the comma list fldIds. Ids are
    ''' wrapped in commas so only whole ids match.
    ''' </summary>
    Private Sub ClearRngValNotSend(ByVal fldIds As String)
        Dim oTab As XlTable
        Dim i, c As Integer
        Dim fldId As String
        fldId = ""
        For i = 1 To m_oXlTabs.Count
            oTab = m_oXlTabs.Item(i)
            For c = 1 To oTab.FieldCount
                fldId = oTab.Item(c).fldId
                If ("," & fldIds & ",").Contains("," & fldId & ",") Then Continue For
                With oTab.Item("F" & fldId)
                    m_oOperator.ClearRngVal(.Rng.sheetIdx, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2 _
                                                     , False, False, True, "", False, False, True)
                End With
            Next

        Next
    End Sub

    ''' <summary>
    ''' Does nothing when no sheets are set for protection. When IsEqualOrGreaterExcel2013 is true,
    ''' it skips a sheet already in m_sSheetIdsProtected; otherwise it skips when the book flag is
    ''' set. Events are disabled during the call and re-enabled only when DisableEvent returned
    ''' True. Errors are swallowed.
    ''' </summary>
    Friend Sub ProtectBook(Optional ByVal activingSheetId As Integer = 0)
        If Len(m_sProtectSheetIds) = 0 Then Exit Sub
        If m_oOperator.IsEqualOrGreaterExcel2013 Then
            If activingSheetId > 0 AndAlso PubFunc.ItemExists(activingSheetId, m_sSheetIdsProtected, ",") Then
                Exit Sub
            End If
        Else
            If m_bBookProtected Then Exit Sub
        End If

        Dim bOldEnableEvent As Boolean
        Dim bInRecalcDate As Boolean = False
        Try
            bOldEnableEvent = DisableEvent()

            m_oOperator.ProtectBook(m_sProtectSheetIds, m_oTmpProp.ProtectPwd, m_oTmpProp.SelLockedCell, _
                                    m_oTmpProp.SetFormat, m_sFileName, m_sSheetIdsProtected)
            If Not m_oOperator.IsEqualOrGreaterExcel2013 Then m_bBookProtected = True

        Catch ex As Exception

        Finally
            If bOldEnableEvent Then EnableEvent()
        End Try

    End Sub
    ''' <summary>
    ''' Returns False without unprotecting when nothing is recorded as protected. For a save in that
    ''' case it still unprotects the book structure. The recorded state is cleared before the
    ''' operator call, whose result is returned.
    ''' </summary>
    Friend Function UnProtectBook(Optional ByVal forSaveFile As Boolean = False) As Boolean
        If Len(m_sProtectSheetIds) = 0 Then Return False
        If m_oOperator.IsEqualOrGreaterExcel2013 Then
            If String.IsNullOrEmpty(m_sSheetIdsProtected) Then
                If forSaveFile Then
                    m_oOperator.UnProtectBookStructure(m_oTmpProp.ProtectPwd, m_sFileName)
                End If
                Return False
            Else
                m_sSheetIdsProtected = ""
            End If
        Else
            If Not m_bBookProtected Then Return False
            m_bBookProtected = False
        End If

        Return m_oOperator.UnProtectBook(m_sProtectSheetIds, m_oTmpProp.ProtectPwd, m_sFileName, forSaveFile)
    End Function
    ''' <summary>
    ''' These return whatever m_oOperator gives back, which ProtectBook uses to decide whether to
    ''' re-enable events.
    ''' </summary>
    Friend Function EnableEvent() As Boolean
        Return m_oOperator.EnableEvent(True)
    End Function
    Friend Function DisableEvent() As Boolean
        Return m_oOperator.EnableEvent(False)
    End Function
    ''' <summary>
    ''' Turns screen refresh on or off through m_oOperator and returns its result.
    ''' </summary>
    Friend Function EnableRefresh() As Boolean
        Return m_oOperator.screenRefresh(True)
    End Function
    Friend Function DisableRefresh() As Boolean
        Return m_oOperator.screenRefresh(False)
    End Function
End Class
