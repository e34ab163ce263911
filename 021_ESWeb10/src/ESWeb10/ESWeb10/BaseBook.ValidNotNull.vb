' Spreads grouped cell properties and collapses runs of equal values in the per-sheet value grids,
' then checks required fields against the database. The grids in moArrV hold one ArrayList per
' sheet, indexed by zero-based sheet number. Each grid is indexed as grid(row)(column) and yields
' a Hashtable per cell. ClearTracedValues finds cells carrying "iGroup" and hands each one to
' SpreadGroupProps. SpreadGroupProps writes the head's properties over the block that follows it
' and records merges in mhResult. ClearValuesMergedIntoEmpty passes runs of equal "photo_url"
' values to setMergeCell, and the validation functions append one Hashtable per failure to
' errSpec.
#If Not SILVERLIGHT Then
Imports System.Web
#Else
Imports System.Windows.Browser
#End If



Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

#If DUPLICATE_COPY Then ' the book's thisBook, moArrV, mhResult, m_err, thisConn, m_oTabs and m_oDba (011's BaseBook.vb)
    Dim sgWSKCfx6A As BookProp '工作簿属性
    ''' <summary>
    ''' Indexed by zero-based sheet number, and each entry is read as rows of rows of cell
    ''' Hashtables by the methods below.
    ''' </summary>
    Public moArrV As ArrayList '所有sheet的values内容
    ''' <summary>
    ''' When this is Nothing, SpreadGroupProps records no merges at all.
    ''' </summary>
    Public mhResult As Hashtable
    Private DhDSLOYbDl As ErrInfo      '错误
    Private UdiSM0F8q5 As connInfo ''连接参数

    Private y3ASUkfBhP As xlTables
    Private Y2SSopIHnn As CLDBCommon.IDBAccessor
#End If

    '清除上溯数据
    Private Sub ClearTracedValues(ByRef rng As xlRng, ByVal style As CESEnum_TabStyle)
        ' WeChat, iOS and Android logins leave the stored sheet values untouched.
        If thisConn.loginType = CESEnum_LoginType.logWx Or thisConn.loginType = CESEnum_LoginType.logIOS Or thisConn.loginType = CESEnum_LoginType.logAndroid Then Exit Sub
        Dim bL, bl1, bS, bs1 As Long
        Dim nSheet As Integer = rng.sheetIdx - 1
        ' moArrV is zero-based, so the one-based sheetIdx is reduced by one.
        Dim castw As ArrayList = moArrV(nSheet)

        ' In column style, the first and third outputs bound the row scan and the second picks the
        ' column. In row style, the second and fourth bound the column scan and the first picks
        ' the row.
        rng.getRngInfo(bS, bL, bs1, bl1, -1)

        If style = CESEnum_TabStyle.tab_Column Then
            Dim l, n As Long
            n = bS
            l = bS
            Do While n <= bs1
                ' A range reaching past the rows held in the grid ends the scan instead of
                ' indexing out of bounds.
                If n >= castw.Count Then Exit Do
                Dim ht As Hashtable = castw(n)(bL)
                '2013-01-31 纵向调相回到横向调的情况
                If ht.ContainsKey("iGroup") Then
                    ' A group head covers iGroup cells including itself. For example, a head at
                    ' row 3 with iGroup 4 gives l = 6, and the scan resumes at row 7, skipping the
                    ' rows SpreadGroupProps just rewrote.
                    l = n + ht("iGroup") - 1
                    SpreadGroupProps(ht, style, nSheet, n, bL, castw)
                    n = l + 1
                Else
                    n += 1
                End If
            Loop
            ' l starts at bS, so the range end moves only when the last group ran past bs1. The
            ' range is widened so later steps see every covered row.
            If l > bs1 Then
                rng.r2 = l
            End If
        ElseIf style = CESEnum_TabStyle.tab_Row Then
            Dim l, n As Long
            n = bL
            l = bL
            Do While n <= bl1
                ' In row style the scan is bounded by the length of row bS rather than by the row
                ' count.
                If n >= castw(bS).Count Then Exit Do
                Dim ht As Hashtable = castw(bS)(n)
                '2013-01-31 纵向调相回到横向调的情况
                If ht.ContainsKey("iGroup") Then
                    l = n + ht("iGroup") - 1
                    SpreadGroupProps(ht, style, nSheet, bS, n, castw)
                    n = l + 1
                Else
                    n += 1
                End If
            Loop
            If l > bl1 Then
                rng.c2 = l
            End If
        End If
    End Sub


    ''' <summary>
    ''' The head cell Prop describes a block of templeteRowcount by templeteColcount cells starting
    ''' at (iRow, iCol), and each count defaults to 1 when absent.
    ''' </summary>
    Private Sub SpreadGroupProps(ByRef Prop As HashTable, ByVal Style As CESEnum_TabStyle,
                   ByVal sheetidx As Integer, ByVal iRow As Integer, ByVal iCol As Integer, ByRef oSheet As ArrayList)
        Dim t1 As ArrayList
        Dim c, templeteColcount As Integer
        Dim bn As String
        Dim t, tNew As HashTable, nSheet As Integer
        Dim templeteRowcount As Integer = PubWeb.getProp(Prop, "templeteRowcount", 1)
        templeteColcount = PubWeb.getProp(Prop, "templeteColcount", 1)  ''模板列数
        ' The count along the grouping direction is dropped from the head before it is cloned, so
        ' the cells written below do not carry it.
        Prop.Remove(IIf(Style = CESEnum_TabStyle.tab_Column, "templeteRowcount", "templeteColcount"))
        Dim id As String = PubWeb.getProp(Prop, "id", "")
        Dim parentId As String = PubWeb.getProp(Prop, "parentId", "")
        Dim level As String = PubWeb.getProp(Prop, "level", "")
        bn = PubWeb.getProp(Prop, "Fun", "")
        If mhResult IsNot Nothing Then
            ' The head itself is registered first, with an empty level and function name. Column
            ' style passes 0 then -1, and row style passes -1 then 0.
            PubWeb.PushMerge(mhResult, sheetidx, iRow, iCol,
                             id, parentId, "",
                             IIf(Style = CESEnum_TabStyle.tab_Column, 0, -1),
                             IIf(Style = CESEnum_TabStyle.tab_Row, 0, -1), "")
        End If
        ' Column style starts at block row 1 and row style at block column 1, so the head's own
        ' line is skipped. nSheet here is a column offset within the block, not a sheet number.
        For c = 0 + IIf(Style = CESEnum_TabStyle.tab_Column, 1, 0) To templeteRowcount - 1
            t1 = oSheet(iRow + c)
            For nSheet = 0 + IIf(Style = CESEnum_TabStyle.tab_Row, 1, 0) To templeteColcount - 1
                t = t1(iCol + nSheet)
                If Not (c = 0 AndAlso nSheet = 0) Then
                    ' Only the head's own column (column style) or row (row style) is rewritten.
                    ' For example, in column style with templeteRowcount 3, the cells at iCol in
                    ' rows iRow+1 and iRow+2 receive the head's properties.
                    If nSheet = 0 And Style = CESEnum_TabStyle.tab_Column Or
                        c = 0 And Style = CESEnum_TabStyle.tab_Row Then
                        ' Removing and then inserting at the same index keeps the row's length and
                        ' the positions of the other cells unchanged.
                        t1.Remove(t)
                        tNew = PubWeb.CloneObject(Prop, 1)
                        t1.Insert(iCol + nSheet, tNew)
                        If mhResult IsNot Nothing Then
                            ' Follower merges carry level and the "Fun" value. Row style passes
                            ' the block's row count first, and column style passes its column
                            ' count second.
                            PubWeb.PushMerge(mhResult, sheetidx, iRow + c, iCol + nSheet, id, parentId, level,
                                             IIf(Style = CESEnum_TabStyle.tab_Row, templeteRowcount, -1),
                                             IIf(Style = CESEnum_TabStyle.tab_Column, templeteColcount, -1), bn)
                        End If
                    End If
                End If
                ' Every visited cell loses the count across the grouping direction, including
                ' cells that were not replaced.
                PubWeb.removeProp(t, IIf(Style = CESEnum_TabStyle.tab_Column, "templeteColcount", "templeteRowcount"))
            Next
        Next
    End Sub

    ''在LoadAllSheetData ，palceCheckValues，MergeChange后面调用，目的是抹除向其他空单元格合并的值。
    Friend Sub ClearValuesMergedIntoEmpty(ByRef rng As xlRng, ByVal style As CESEnum_TabStyle, Optional ByVal bCheckNext As Boolean = False, Optional ByVal rngNext As xlRng = Nothing)
        ' The same mobile and WeChat login types as ClearTracedValues skip all merging.
        If thisConn.loginType = CESEnum_LoginType.logWx Or thisConn.loginType = CESEnum_LoginType.logIOS Or thisConn.loginType = CESEnum_LoginType.logAndroid Then Exit Sub
        Dim tIsTwo As Boolean = False
        Dim bl, bs, bcc, brr As Long
        Dim sLastPhoto As String = String.Empty
        Dim bIsTwo2 As Boolean = False
        Dim nextVal, lastVal, lastNext As String
        Dim brt, brb, brl, brc As Long
        Dim nlast, nStart, bc2, br2, nT As Long
        Dim nSheet As Integer
        nSheet = rng.sheetIdx - 1
        Dim castw As ArrayList = moArrV(nSheet)

        ' The outputs are then used as row start, column start, row end and column end, matching
        ' the argument order given to setMergeCell below.
        rng.getRngInfo(bcc, bs, brr, bl, -1)
        nextVal = ""
        ' Only brl (column style) and br2 (row style) are used from the neighbouring range. They
        ' name the parallel column or row whose values must also match when bCheckNext is set.
        If rngNext IsNot Nothing Then rngNext.getRngInfo(br2, brl, brb, brt, -1)
        If style = CESEnum_TabStyle.tab_Column Then
            lastVal = ""
            lastNext = ""
            nlast = bcc
            nStart = bcc
            For nT = bcc To brr
                If nT >= castw.Count Then Exit For
                tIsTwo = CType(castw(nT)(bs), Hashtable)("iGroup") Is Nothing
                bc2 = IIf(tIsTwo, -1, CType(castw(nT)(bs), Hashtable)("iGroup"))
                ' A cell with "iGroup" leaves sLastPhoto unchanged, so it compares equal to the
                ' value before it and extends the current run.
                If bc2 < 0 Then
                    If CType(castw(nT)(bs), Hashtable).ContainsKey("photo_url") Then
                        ''2016-1-19 区分obj_id相同的情况
                        sLastPhoto = CType(castw(nT)(bs), Hashtable)("photo_url").ToString
                    Else
                        sLastPhoto = ""
                    End If
                End If

                If bCheckNext Then
                    bIsTwo2 = CType(castw(nT)(brl), Hashtable)("iGroup") Is Nothing
                    brc = IIf(bIsTwo2, -1, CType(castw(nT)(brl), Hashtable)("iGroup"))
                    If brc < 0 Then
                        nextVal = CType(castw(nT)(brl), Hashtable)("photo_url").ToString
                    End If
                End If
                ' An equal value extends the run by moving nStart, and with bCheckNext the
                ' neighbouring value must also be unchanged. Otherwise the run ending at the
                ' previous cell is flushed, and a new run starts here.
                If String.Compare(sLastPhoto, lastVal) = 0 Then
                    ''判断下个值是否相同
                    If Not bCheckNext OrElse (bCheckNext AndAlso String.Compare(nextVal, lastNext) = 0) Then
                        nStart = nT
                        Continue For
                    End If
                End If
                ' Only a run of two or more rows with a non-empty value is passed on. For example,
                ' "a" in rows 2 to 4 followed by "b" in row 5 calls setMergeCell(nSheet, 2, bs, 4,
                ' bl).
                If nStart > nlast AndAlso lastVal.Length > 0 Then
                    setMergeCell(nSheet, nlast, bs, nStart, bl)
                End If
                lastVal = sLastPhoto
                lastNext = nextVal
                nlast = nT
                nStart = nT
            Next
            ' The run still open at the end is flushed here. When the last cell extended the run,
            ' sLastPhoto equals lastVal. When it began a new run, nStart equals nlast and nothing
            ' is called.
            If nStart > nlast AndAlso sLastPhoto.Length > 0 Then
                setMergeCell(nSheet, nlast, bs, nStart, bl)
            End If
        ElseIf style = CESEnum_TabStyle.tab_Row Then
            lastVal = ""
            lastNext = ""
            nlast = bs
            nStart = bs
            For nT = bs To bl
                ' Row style bounds the scan by the length of row bcc and passes rows bcc to brr
                ' with columns nlast to nStart.
                If nT >= castw(bcc).Count Then Exit For
                tIsTwo = CType(castw(bcc)(nT), Hashtable)("iGroup") Is Nothing
                brc = IIf(tIsTwo, -1, CType(castw(bcc)(nT), Hashtable)("iGroup"))
                If brc < 0 Then
                    If CType(castw(bcc)(nT), Hashtable).ContainsKey("photo_url") Then
                        ''2016-1-19 区分obj_id相同的情况
                        sLastPhoto = CType(castw(bcc)(nT), Hashtable)("photo_url").ToString
                    Else
                        sLastPhoto = ""
                    End If
                End If

                If bCheckNext Then
                    bIsTwo2 = CType(castw(br2)(nT), Hashtable)("iGroup") Is Nothing
                    bc2 = IIf(bIsTwo2, -1, CType(castw(br2)(nT), Hashtable)("iGroup"))
                    If bc2 < 0 Then
                        nextVal = CType(castw(br2)(nT), Hashtable)("photo_url").ToString
                    End If
                End If

                If String.Compare(sLastPhoto, lastVal) = 0 Then
                    If Not bCheckNext OrElse (bCheckNext AndAlso String.Compare(nextVal, lastNext) = 0) Then
                        nStart = nT
                        Continue For
                    End If
                End If

                ' The same rule as column style applies: only runs of two or more cells with a
                ' non-empty value are merged.
                If nStart > nlast AndAlso lastVal.Length > 0 Then
                    setMergeCell(nSheet, bcc, nlast, brr, nStart)
                End If
                lastVal = sLastPhoto
                lastNext = nextVal
                nlast = nT
                nStart = nT
            Next
            If nStart > nlast AndAlso sLastPhoto.Length > 0 Then
                setMergeCell(nSheet, bcc, nlast, brr, nStart)
            End If
        End If
    End Sub

    ''检查非空值
#If DUPLICATE_COPY Then ' 011's BaseBook.ValidNotNull.vb holds the built copy
    Public Function ValidNotNull_(ByRef bIsValid As Boolean, ByRef SheetNo As Integer, ByRef errSpec As ArrayList) As Boolean
        Dim t As xlTable, sNotNullPrompt As String
        sNotNullPrompt = ""

        ' Any runtime error in the loop jumps to ErrHandler, which reports it through m_err and
        ' returns False.
        On Error GoTo ErrHandler
        SheetNo = -1
        bIsValid = True
        ' m_oTabs is indexed from 1, while SheetNo is reported zero-based.
        For j As Integer = 1 To m_oTabs.Count()
            t = m_oTabs.item(j)
            Dim nSheet As Integer = t.SheetId - 1
            ' A required table that fails y6RSmVVNFX has its field checks skipped and SheetNo set
            ' to its sheet.
            If t.required AndAlso Not y6RSmVVNFX(t, thisBook.kk, errSpec) Then
                bIsValid = False
                SheetNo = nSheet
            Else
                Dim nColcount As Integer
                nColcount = t.fieldNum
                For nColIdx As Integer = 1 To nColcount
                    With t.fld(nColIdx)
                        If .notNull Then
                            If t.Style <> CESEnum_TabStyle.tab_List Then
                                If Not ValidNotNull_Field_(t, t.fld(nColIdx), sNotNullPrompt, errSpec) Then
                                    ' SheetNo keeps the sheet of the first failure. Later failures
                                    ' still add entries to errSpec.
                                    If bIsValid = True Then
                                        SheetNo = nSheet
                                        bIsValid = False
                                    End If
                                End If
                            ElseIf t.Style = CESEnum_TabStyle.tab_List Or Len(.notNullPrompt) > 0 Then
                                If Not ValidNotNull_List_(t, t.fld(nColIdx), sNotNullPrompt, errSpec) Then
                                    If bIsValid = True Then
                                        SheetNo = nSheet
                                        bIsValid = False
                                    End If
                                End If
                            End If
                            ' Scanning stops at the first failure once a prompt has been captured.
                            ' True means the check ran, and bIsValid carries the outcome.
                            If bIsValid = False And Len(sNotNullPrompt) > 0 Then
                                GoTo LBL000
                            End If
                        End If
                    End With
                Next
            End If
        Next
LBL000:
        Return True
ErrHandler:
        q95SIVDCjU(m_err, Err.Number, Err.Description, "ValidNotNull_")
        Return False
    End Function
#End If

    '当全表所有行通过下拉条件生成，
    '应该验证下是否全部行都没有值，这样才不被视为非空
    Private Function ValidNotNull_List_(ByRef t As xlTable, ByRef f As xlField, ByRef sNotNullPrompt As String, ByRef errSpec As ArrayList) As Boolean
        Dim rs As CLDBCommon.IESRecordset
        Dim oParams As New CLDBCommon.cESParams, s As String, t1 As Hashtable
        s = "Select count(0) From (Select  0 From [" & _
            t.LocalName & "_static$] with(nolock) Where kk = '" & Replace(thisBook.kk, "'", "''") & "' and ("
        s = s & ") "
        s = Replace(s, "sColField", f.LocalName)
        rs = m_oDba.ExecQuery(s, oParams, Nothing)
        Using rs
            ' A zero count means the field passes. Otherwise a single entry is reported for the
            ' whole field, anchored at the field's first cell.
            If rs.fields(0) = 0 Then
                Return True
            End If
        End Using

        sNotNullPrompt = f.notNullPrompt
        t1 = New Hashtable
        t1.Add("ValidSheetId", t.SheetId - 1)
        t1.Add("tabId", t.tabId)
        t1.Add("fldId", f.fldId)
        t1.Add("rows", f.rng.r1)
        t1.Add("cols", f.rng.c1)
        t1.Add("value", "")
        If sNotNullPrompt <> "" Then
            t1.Add("prompt", sNotNullPrompt)
        Else
            ' Without a configured prompt, the field name is shown instead.
            t1.Add("prompt", f.FldName)
        End If
        errSpec.Add(t1)
        Return False

    End Function

    '检查本字段是否非空，.NotNull=True
    Private Function ValidNotNull_Field_(ByRef t As xlTable, ByRef f As xlField, ByRef sNotNullPrompt As String, ByRef errSpec As ArrayList) As Boolean
        Dim rs As CLDBCommon.IESRecordset = Nothing
        Dim oParams As New CLDBCommon.cESParams, s As String, t1 As Hashtable
        Dim nSheet As Integer, nStartRow As Integer, nStartCol As Integer, nrow As Integer, nCol As Integer
        ' Cross tables also select cp, since their failures need both a row and a column offset.
        If t.Style <> CESEnum_TabStyle.tab_Cross Then
            s = "Select distinct Cast(rp as Int) rp From [" & _
                t.LocalName & "_static$] with(nolock) Where kk = '" & Replace(thisBook.kk, "'", "''") & "' and ("
            s = s & ") "
        Else
            s = "Select distinct Cast(rp as Int) rp,cp From [" & _
                t.LocalName & "_static$] with(nolock) Where kk = '" & Replace(thisBook.kk, "'", "''") & "' and ("
            s = s & ") "
        End If
        s = Replace(s, "sColField", f.LocalName)
        rs = m_oDba.ExecQuery(s, oParams, Nothing)

        ' Zero rows means the field passes, and sNotNullPrompt is left as it was.
        Using rs
            If rs.rowCount = 0 Then
                Return True
            End If
            sNotNullPrompt = f.notNullPrompt
            nSheet = t.SheetId - 1
            nStartRow = f.rng.r1
            nStartCol = f.rng.c1
            Do While Not rs.eof
                ' The value read is one-based and becomes an offset from the field's anchor. For
                ' example, a value of 3 with f.rng.r1 = 5 in column style reports row 7.
                nrow = rs.fields(0, 1) - 1
                If t.Style = CESEnum_TabStyle.tab_Cross Then
                    nCol = rs.fields(0, 1) - 1
                End If
                ' Column style offsets the row, row style offsets the column, and cross style
                ' offsets both.
                If t.Style = CESEnum_TabStyle.tab_Column Then
                    nStartRow = f.rng.r1 + nrow
                ElseIf t.Style = CESEnum_TabStyle.tab_Row Then
                    nStartCol = f.rng.c1 + nrow
                Else
                    nStartRow = f.rng.r1 + nrow
                    nStartCol = f.rng.c1 + nCol
                End If
                t1 = New Hashtable
                t1.Add("ValidSheetId", nSheet)
                t1.Add("tabId", t.tabId)
                t1.Add("fldId", f.fldId)
                t1.Add("rows", nStartRow)
                t1.Add("cols", nStartCol)
                t1.Add("value", "")
                If sNotNullPrompt <> "" Then
                    t1.Add("prompt", sNotNullPrompt)
                Else
                    t1.Add("prompt", f.FldName)
                End If

                ' One errSpec entry is added per returned row, each with an empty value and the
                ' same prompt.
                errSpec.Add(t1)
                rs.MoveNext()
            Loop
        End Using
        ' False is returned only after at least one entry has been added to errSpec.
        Return False

    End Function

End Class
End Namespace
