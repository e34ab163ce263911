' Writes one in-memory table of the book to the database: SaveTableToDb checks the requested
' fields, deletes the stored rows, builds parameter records, inserts them and then raises the
' table's MaxRn from a query. Row and column tables go through BuildTableParams, which can narrow
' the range with GetFieldRange and reads cells through GetCellValue. Cell tables go through
' BuildCellTableParams. Both builders use FormatValue to normalise each value and to decide
' whether a record holds any data. UpdateRefFieldValues separately executes one SQL statement per
' field returned by a query built from the xlcRef and xlcLink type codes.
Imports ESCal
Imports ESCalCln10

Imports ESCore

Imports CLDBCommon
Imports UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1


Namespace ESWeb10.ESWeb10


    Partial Public Class BaseBook


#If DUPLICATE_COPY Then ' the book's error is m_err (011's BaseBook.vb)
        ''' <summary>
        ''' Only compiled when DUPLICATE_COPY is defined.
        ''' </summary>
        Private DhDSLOYbDl As ErrInfo
#End If


        ''' <summary>
        ''' 將某一個Table寫入DB。FldStr用來設定那些Fld需要寫入DB。
        ''' </summary>
        ''' <param name="c">Table</param>
        ''' <param name="FldStr">用來設定那些Fld需要寫入DB。</param>
        Friend Function SaveTableToDb(ByRef c As xlTable _
                             , Optional FldStr As String = "" _
                             , Optional UseSeq As Boolean = False _
                             , Optional ByRef prng As xlRng = Nothing _
                             , Optional bNoDataInsertBlank As Boolean = False) As Boolean

            ' Any error below, including the raise for a missing field, jumps to errH, so the
            ' caller gets False instead of an exception.
            On Error GoTo errH

            Dim aryFld() As String
            Dim fld As xlField
            Dim fldValue As Object
            Dim ps As CLDBCommon.cESParams

            Dim outputAllFlds As Boolean = True
            Dim fldCount As Integer
            Dim ii As Integer
            ' By default every field of the table is used, addressed by its 1-based position.
            Dim rtValue As Integer = c.fieldNum
            aryFld = Nothing
            If Len(FldStr) > 0 Then
                outputAllFlds = False
                ' With FldStr given, only the listed names are checked and the count becomes the
                ' number of entries, so three names give 3.
                aryFld = Split(FldStr, cfI84dsoo5(44798))
                rtValue = UBound(aryFld) + 1  '表欄數
            End If

            ' Validation runs before the delete, so an unknown field name leaves the stored rows
            ' untouched.
            For ii = 1 To rtValue
                If outputAllFlds = True Then
                    fld = c(ii)
                Else   ' 只列出那些需要的 Fld
                    fld = c(aryFld(ii - 1))
                End If
                If fld Is Nothing Then
                    Err.Raise(-4795, , Global.ESWeb10.Resources.res.S01020)
                End If
            Next ii

            Dim localTName As String = c.LocalName
            ps = New CLDBCommon.cESParams
            ps.SetText(0, cfI84dsoo5(44804), thisBook.kk, False, False)
            ' Existing rows matching the single text parameter are removed first, so the save
            ' replaces the table's contents rather than appending.
            m_oDba.DeleteTable(localTName, ps, , , Nothing)
            fldValue = Nothing

            Dim drecs As CLDBCommon.cESParams
            drecs = Nothing

            ' Row and column tables produce one record per table row or column; a cell table is
            ' saved cell by cell from its first field only.
            If c.Style <> CESEnum_TabStyle.CellTab Then
                ' UseSeq fills the bOutRangeOnly parameter, so prng is used only when UseSeq is
                ' True.
                BuildTableParams(c, FldStr, drecs, fldCount, UseSeq, prng, bNoDataInsertBlank)
            Else

                BuildCellTableParams(drecs, c(1), fldCount, bNoDataInsertBlank)

            End If


            ' fldCount is the number of records built; at zero nothing is inserted and the table
            ' stays empty after the delete.
            If fldCount > 0 Then
                m_oDba.InsertTable(localTName, drecs, , , Nothing)
            End If

            Dim sSQL As String = cfI84dsoo5(44812) & localTName & cfI84dsoo5(44894) & thisBook.kk & cfI84dsoo5(44920)
            Using frs As CLDBCommon.IESRecordset = m_oDba.ExecQuery(sSQL, Nothing)
                ' The first column of the query result can only raise MaxRn, never lower it.
                If (frs.fields(0) > c.MaxRn) Then
                    c.MaxRn = frs.fields(0)
                End If
            End Using

            SaveTableToDb = True
loExit:
            Return SaveTableToDb
errH:
            ' The error goes into m_err and the function returns False, because the result is
            ' only set to True on success.
            assignErr(m_err, CStr(Err.Number), Err.Description, cfI84dsoo5(44928))
            Resume loExit

        End Function

        ''' <summary>
        ''' The query text is built from RtId and the xlcRef and xlcLink type codes; each returned
        ''' first column is taken as a field id, resolved through m_oTabs together with its parent
        ''' table, and a statement naming the field id, the field's local name and the table's local
        ''' name is executed.
        ''' </summary>
        Private Sub UpdateRefFieldValues()
            Dim drecs As CLDBCommon.cESParams
            Dim frs As CLDBCommon.IESRecordset
            Dim sSQL As String
            sSQL = cfI84dsoo5(44962) & thisBook.RtId & cfI84dsoo5(45046) & CStr(CESEnum_BaseType.xlcRef) & cfI84dsoo5(45082) & CStr(CESEnum_BaseType.xlcLink) & cfI84dsoo5(45112)
            drecs = New CLDBCommon.cESParams
            frs = m_oDba.ExecQuery(sSQL, drecs)
            Using frs
                ' Exit Sub inside Using still disposes the recordset.
                If frs.eof Then Exit Sub
                While Not frs.eof
                    Dim FldId As Integer
                    Dim fld As xlField
                    Dim tb As xlTable
                    Dim sTable As String
                    FldId = CInt(frs.fields(0))
                    fld = m_oTabs.GetFld(FldId)
                    tb = fld.Parent
                    ' xlcRef fields use one target name and every other returned field uses the
                    ' other.
                    sTable = CStr(IIf(fld.BaseType = CESEnum_BaseType.xlcRef, cfI84dsoo5(45120), cfI84dsoo5(45140)))
                    sSQL = cfI84dsoo5(45162) & sTable & cfI84dsoo5(45190) & thisBook.kk & cfI84dsoo5(45216) & fld.fldId & cfI84dsoo5(45246) & fld.LocalName & cfI84dsoo5(45302) & tb.LocalName & cfI84dsoo5(45318) & thisBook.kk & cfI84dsoo5(45344)
                    ' The same empty parameter collection serves the query and every statement;
                    ' all values are concatenated into the SQL text.
                    m_oDba.ExecSql(sSQL, drecs, , , Nothing)
                    frs.MoveNext()
                End While
            End Using
        End Sub

        ''' <summary>
        ''' Returns the field's range, or with bOutRangeOnly its intersection with prng along the
        ''' table's direction: rows for RowTab, columns for ColTab, both for CellTab. A RowTab field
        ''' on rows 3 to 20 with prng rows 5 to 10 gives rows 5 to 10, columns unchanged. prng must
        ''' be set when bOutRangeOnly is True, and without overlap r1 ends greater than r2.
        ''' </summary>
        Private Function GetFieldRange(ByRef c As xlField _
                                   , ByVal bOutRangeOnly As Boolean _
                                   , ByRef prng As xlRng) As xlRng
            Dim tabstyle As CESEnum_TabStyle
            Dim myRng As xlRng = c.rng.clone()
            ' The style is read late-bound from the parent, by property name.
            tabstyle = CType(CInt(CallByName(c.Parent, cfI84dsoo5(45354), CallType.Get)), CESEnum_TabStyle)
            If bOutRangeOnly = False Then Return myRng

            If tabstyle = CESEnum_TabStyle.RowTab Then
                myRng.r1 = Math.Max(myRng.r1, prng.r1)
                myRng.r2 = Math.Min(myRng.r2, prng.r2)
            ElseIf tabstyle = CESEnum_TabStyle.ColTab Then
                myRng.c1 = Math.Max(myRng.c1, prng.c1)
                myRng.c2 = Math.Min(myRng.c2, prng.c2)
            ElseIf tabstyle = CESEnum_TabStyle.CellTab Then
                myRng.r1 = Math.Max(myRng.r1, prng.r1)
                myRng.r2 = Math.Min(myRng.r2, prng.r2)
                myRng.c1 = Math.Max(myRng.c1, prng.c1)
                myRng.c2 = Math.Min(myRng.c2, prng.c2)
            End If
            Return myRng
        End Function

        ''' <summary>
        ''' Builds one record per table row (RowTab) or per column (other styles) that has at least
        ''' one non-empty field, and returns the number of records in fldCount.
        ''' </summary>
        Private Sub BuildTableParams(c As xlTable, ByVal fldStr As String _
                               , ByRef rs As CLDBCommon.cESParams, ByRef fldCount As Integer _
                               , Optional bOutRangeOnly As Boolean = False _
                               , Optional ByRef prng As xlRng = Nothing _
                               , Optional bNoDataInsertBlank As Boolean = False)
            Dim aryBaseType(), aryRowVal(), aryColVal(), aryFldName(), aryFmtType() As String
            Dim fld As xlField

            Dim tableRng As xlRng
            Dim fldStartIndex As Integer
            Dim aryFld() As String

            rs = New CLDBCommon.cESParams

            ' The first field's range stands for the extent of the whole table.
            tableRng = GetFieldRange(c(1), bOutRangeOnly, prng)

            fldStartIndex = c.fieldNum
            If Len(fldStr) > 0 Then

                aryFld = Split(fldStr, cfI84dsoo5(45368))
            Else
                aryFld = Split(c.fldsList, cfI84dsoo5(45374))
            End If
            ' The list length replaces the initial fieldNum; an empty fldStr uses every name in
            ' fldsList.
            fldStartIndex = UBound(aryFld) + 1

            Dim fldBaseTypes As String = ""
            Dim fldRows As String = ""
            Dim fldCols As String = ""
            Dim fldNames As String = ""
            Dim fldTypes As String = ""

            ' Per-field metadata is gathered once into parallel arrays indexed by field position,
            ' so the record loop does not look fields up again.
            For ii As Integer = 0 To fldStartIndex - 1
                fld = c(aryFld(ii))
                If ii > 0 Then
                    fldBaseTypes &= cfI84dsoo5(45380)
                    fldRows &= cfI84dsoo5(45386)
                    fldCols &= cfI84dsoo5(45392)
                    fldNames &= cfI84dsoo5(45398)
                    fldTypes &= cfI84dsoo5(45404)
                End If
                fldBaseTypes &= CStr(fld.BaseType)
                fldRows &= CStr(fld.rng.r1)
                fldCols &= CStr(fld.rng.c1)
                fldNames &= fld.LocalName
                fldTypes &= CStr(dbType_(fld.BaseType))
            Next
            aryBaseType = fldBaseTypes.Split(","c)
            aryRowVal = fldRows.Split(","c)
            aryColVal = fldCols.Split(","c)
            aryFldName = fldNames.Split(","c)
            aryFmtType = fldTypes.Split(","c)
            fld = c(1)

            Dim rowStartIndex As Integer
            If bOutRangeOnly Then
                ' This is the offset of the clipped range from the table's start, so sequence
                ' numbers stay relative to the whole table. A RowTab starting at row 3 and clipped
                ' to start at row 5 gives 2, and its first written record is numbered 3.
                rowStartIndex = IIf(c.Style = CESEnum_TabStyle.RowTab, tableRng.r1 - fld.rng.r1, tableRng.c1 - fld.rng.c1)
            Else
                rowStartIndex = 0
            End If
            ' Number of records to scan: rows of the range for RowTab, columns otherwise.
            Dim maxsRow As Integer = IIf(c.Style = CESEnum_TabStyle.RowTab, tableRng.r2 - tableRng.r1 + 1, tableRng.c2 - tableRng.c1 + 1)
            Dim iCount As Integer
            Dim SheetIdx As Integer
            Dim tColl As ArrayList

            iCount = 1
            SheetIdx = c.SheetId - 1
            ' SheetId is 1-based while moArrV is indexed from 0; tColl holds the sheet's rows.
            tColl = CType(moArrV(SheetIdx), ArrayList)
            Dim row As ArrayList = Nothing

            Dim xIdx As Integer
            ' Starts one before the first row or column because the loop increments before use.
            xIdx = IIf(c.Style = CESEnum_TabStyle.RowTab, tableRng.r1, tableRng.c1) - 1

            Dim oVals(fldStartIndex - 1) As Object

            Dim c0 As Boolean = False
            Dim x0 As Integer = 0
            Dim yIdx As Integer = 0

            For jj As Integer = 1 To maxsRow
                Dim bb As Boolean = True
                xIdx = xIdx + 1
                ' For RowTab the record index picks the row and each field supplies its column;
                ' for column tables the record index is the column and each field supplies its
                ' row.
                If c.Style = CESEnum_TabStyle.RowTab Then
                    row = CType(tColl(xIdx), ArrayList)
                    yIdx = xIdx
                Else
                    x0 = xIdx
                End If
                For ii As Integer = 1 To fldStartIndex
                    Dim ft As CESEnum_BaseType = CType(CInt(aryBaseType(ii - 1)), CESEnum_BaseType)
                    If (c.Style = CESEnum_TabStyle.RowTab) Then
                        x0 = CInt(aryColVal(ii - 1))
                    Else
                        yIdx = CInt(aryRowVal(ii - 1))
                        row = CType(tColl(yIdx), ArrayList)
                    End If
                    ' GetCellValue receives the row list, the sheet rows, then the row index and
                    ' the column index.
                    Dim fv As Object = GetCellValue(row, tColl, yIdx, x0)
                    c0 = False
                    ' c0 marks a zero constant produced by a formula; passed as bfixTime, it keeps
                    ' such a zero from counting as data, while a typed zero does count.
                    If (Not IsNothing(fv)) AndAlso ft = CESEnum_BaseType.xlcConst AndAlso IsNumeric(fv) AndAlso fv = 0 AndAlso moCalculator.cellHasFormula(c.SheetId, yIdx, x0) Then
                        c0 = True
                    End If

                    FormatValue(fv, ft, bb, c0, CESEnum_TimeFmt.Format_0)
                    oVals(ii - 1) = fv
                Next
                ' bb stays True only if every field was judged empty, so the record is skipped; jj
                ' still advances, so skipped rows leave gaps in the sequence numbers.
                If Not bb Then
                    '將這筆資料寫入rs
                    rs.SetText(0, cfI84dsoo5(45410), thisBook.kk, False, False)
                    rs.SetInt(1, cfI84dsoo5(45418), rowStartIndex + jj)
                    For ii As Integer = 1 To fldStartIndex
                        ' Field values start at slot 2, after the two fixed slots.
                        DBHelper.SetCol(rs, aryFldName(ii - 1), oVals(ii - 1), CType(aryFmtType(ii - 1), CLDBCommon.ESDataTypes), , , , 1 + ii)
                    Next
                    iCount = iCount + 1
                End If
            Next

            ' When no record qualified, bNoDataInsertBlank adds one record holding only slot 0, so
            ' the table still gets a row.
            If iCount = 1 Then
                If bNoDataInsertBlank Then
                    rs.SetText(0, cfI84dsoo5(45426), thisBook.kk, False, False)
                    iCount = iCount + 1
                End If
            End If
            ' iCount starts at 1, so this is the number of records built.
            fldCount = iCount - 1
        End Sub

        ''' <summary>
        ''' Looks up the cell hashtable at position yIdx in row c and returns its value entry,
        ''' following marker keys that point to another row or column, and fills the optional sFmt.
        ''' </summary>
        Private Function GetCellValue(c As ArrayList _
                                      , ByRef rowColl As ArrayList _
                                      , ByVal xIdx As Integer _
                                      , ByVal yIdx As Integer _
                                      , Optional ByRef sFmt As String = "") As Object
            Dim v As Hashtable
            Dim rowHashTable As Boolean
            Dim offset As Integer

            v = CType(c(yIdx), Hashtable)
            rowHashTable = False
            ' When this key is present, the row is replaced by the one the stored offset points
            ' back to, so row index 7 with a stored 2 reads row 5.
            If v.ContainsKey(cfI84dsoo5(45434)) Then
                rowHashTable = True
                '調整  X Index
                c = CType(rowColl(CInt(xIdx - v(cfI84dsoo5(45442)))), ArrayList)

            End If
            ' Likewise, the column index moves back by its stored offset.
            If v.ContainsKey(cfI84dsoo5(45450)) Then
                rowHashTable = True
                '調整 Y Index
                yIdx = CInt(yIdx - v(cfI84dsoo5(45458)))
            End If
            ' The hashtable is re-read only when a redirect happened, using the adjusted row,
            ' column or both.
            If rowHashTable Then
                v = CType(c(yIdx), Hashtable)

            End If

            Dim fldObj As Object = v(cfI84dsoo5(45466))

            If (Not String.IsNullOrEmpty(CStr(fldObj))) AndAlso v.ContainsKey(cfI84dsoo5(45472)) Then
                offset = CInt(v(cfI84dsoo5(45480)))
                ' With offset 1 and the given suffix, the last character is dropped and the number
                ' divided by 100, so 250 followed by the suffix becomes 2.5.
                If (offset = 1 AndAlso fldObj.ToString.EndsWith(cfI84dsoo5(45488))) Then
                    fldObj = (CDbl(fldObj.ToString.Substring(0, fldObj.ToString.Length - 1)) / 100)
                End If
            End If


            ' sFmt is reset on every call, to "" when the cell has no format entry.
            If v.ContainsKey(cfI84dsoo5(45494)) Then
                sFmt = CStr(v(cfI84dsoo5(45504)))
            Else
                sFmt = ""
            End If

            Return fldObj

        End Function

        ''' <summary>
        ''' Writes one record per non-empty cell of a single field's range, with the row in slot 1,
        ''' the column in slot 2 (both 1-based within the range) and the value in slot 3. Rows 4 to
        ''' 6 and columns 2 to 3 scan 6 cells, and the cell at sheet row 5, column 3 is stored as
        ''' row 2, column 2.
        ''' </summary>
        Private Sub BuildCellTableParams(ByRef drecs As CLDBCommon.cESParams, ByRef fld As xlField, ByRef fldCount As Integer _
                                 , Optional bNoDataInsertBlank As Boolean = False)

            drecs = New CLDBCommon.cESParams
            Dim iCount As Integer

            Dim fldValue As Object
            Dim bOk As Boolean
            Dim fldType As CESEnum_BaseType

            Dim esdataType As CLDBCommon.ESDataTypes
            Dim cellRange As xlRng = fld.rng.clone()

            fldType = fld.BaseType
            esdataType = dbType_(fld.BaseType)
            Dim xlen As Integer = cellRange.r2 - cellRange.r1 + 1
            Dim ylen As Integer = cellRange.c2 - cellRange.c1 + 1

            iCount = 1

            Dim sIndex As Integer = fld.sheetId - 1
            ' Cell values come from ArrV here, indexed from 0 by the 1-based sheetId.
            Dim rowColl As ArrayList = CType(ArrV(sIndex), ArrayList)
            Dim cols As ArrayList
            Dim r, c As Integer
            For r = 1 To xlen
                cols = CType(rowColl(cellRange.r1 + r - 1), ArrayList)
                For c = 1 To ylen
                    bOk = True
                    fldValue = CType(cols(cellRange.c1 + c - 1), Hashtable)(cfI84dsoo5(45514))
                    ' bfixTime is False, so a zero in the cell counts as data.
                    FormatValue(fldValue, fldType, bOk, False, CESEnum_TimeFmt.Format_0)
                    If Not bOk Then
                        drecs.SetText(0, cfI84dsoo5(45520), thisBook.kk, False, False)
                        drecs.SetInt(1, cfI84dsoo5(45528), r)
                        drecs.SetInt(2, cfI84dsoo5(45536), c)
                        DBHelper.SetCol(drecs, fld.LocalName, fldValue, esdataType, , , , 3)
                        iCount = iCount + 1
                    End If
                Next

            Next
            ' With no data and bNoDataInsertBlank, a placeholder record at row 1, column 1 with no
            ' value is added.
            If iCount = 1 Then
                If bNoDataInsertBlank Then
                    drecs.SetText(0, cfI84dsoo5(45544), thisBook.kk, False, False)
                    drecs.SetInt(1, cfI84dsoo5(45552), 1)
                    drecs.SetInt(2, cfI84dsoo5(45560), 1)
                    iCount = iCount + 1
                End If
            End If
            fldCount = iCount - 1

        End Sub

        ''' <summary>
        ''' Normalises c in place and clears bEmpty when the value counts as data for its base type.
        ''' </summary>
        Private Sub FormatValue(ByRef c As Object, ByVal fldType As CESEnum_BaseType _
                              , Optional ByRef bEmpty As Boolean = False _
                              , Optional ByVal bfixTime As Boolean = True _
                              , Optional ByVal datefmt As CESEnum_TimeFmt = CESEnum_TimeFmt.Format_0)
            ' Error values become empty strings before any comparison.
            If IsError(c) Then c = ""
            Dim isok As Boolean
            Try
                ' A tab and the ChrW(&HA1A1) character are treated as empty.
                If c = ControlChars.Tab Then c = ""
                If c = ChrW(&HA1A1) Then c = ""
                ' A constant ending in the given suffix loses it and, if then numeric, is divided
                ' by 100. Any exception in this block is swallowed, and c keeps the value it had
                ' reached.
                If (fldType = CESEnum_BaseType.xlcConst AndAlso Not c Is Nothing AndAlso c.ToString.EndsWith(cfI84dsoo5(45568))) Then
                    c = c.ToString.Replace(cfI84dsoo5(45574), "")
                    If (IsNumeric(c)) Then
                        c = c / 100.0
                    End If
                End If
            Catch ex As Exception

            End Try

            ' Callers pass bEmpty as True; it is only ever cleared.
            If IsNothing(c) = False Then
                If fldType = CESEnum_BaseType.xlcConst Then
                    ' A non-numeric constant leaves bEmpty unchanged; a zero clears it only when
                    ' bfixTime is False.
                    If IsNumeric(c) Then
                        If c <> 0 Then
                            bEmpty = False
                        ElseIf bfixTime = False Then
                            bEmpty = False
                        End If
                    End If
                ElseIf fldType = CESEnum_BaseType.xlcDate Then
                    ' Blank text or the given marker string makes the date invalid.
                    If (Trim(CStr(c)) = "" Or c = cfI84dsoo5(45580)) Then
                        isok = False
                    ElseIf IsDate(c) Then
                        ' Dates whose OLE Automation value is 0 or less are rejected.
                        If CDate(c).ToOADate <= 0 Then
                            isok = False
                        Else
                            isok = True
                        End If
                        ' Format_2 replaces a valid date with a prefix followed by a formatted
                        ' string.
                        If (isok AndAlso datefmt = CESEnum_TimeFmt.Format_2) Then
                            c = cfI84dsoo5(45586) & String.Format(cfI84dsoo5(45612), DateTime.Parse(CStr(c)))
                        End If
                    ElseIf IsNumeric(c) Then
                        'is number it is oadate
                        c = EsPubFunc.F_NumToDate(c, 0, datefmt)
                        ' The converted value is accepted only if it is non-empty and a date.
                        If Not c Is Nothing AndAlso CStr(c).Length > 0 AndAlso IsDate(CDate(c)) Then
                            isok = True
                        Else
                            isok = False
                        End If
                    Else
                        isok = False
                    End If
                    If (isok) Then
                        bEmpty = False
                    Else
                        ' An invalid date becomes Nothing and bEmpty is left unchanged.
                        c = Nothing

                    End If

                Else
                    ' Any other type counts as data when its text is non-empty.
                    If Len(c) > 0 Then bEmpty = False
                End If
            End If
        End Sub
    End Class
End Namespace
