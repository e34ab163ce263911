' Finds empty cells of a field, places stored pictures and links into the workbook, and replays
' stored cell formats for the current case. CollectFieldValues queries either the case database or
' a session buffer table for empty rows of one field and turns them into sheet addresses, which it
' appends to caller-owned text. SyncCasePictures and SyncCaseLinks follow one pattern. They read
' the pending rows (state=1) of case_pic or case_link for _caseKey and resolve each row to a field
' through _tables. They adjust the position by table style and hand it to CalcEngine, then purge
' unusable rows and reset every row to state 0. ApplyCellFormats replays case_format rows through
' CalcEngine and then deletes them, so each stored format is applied once.
Imports ESCore3
Imports CommonLib
Imports ADODB
Imports ESCore3.Common
Imports DBInterface
Imports ESBasic

Partial Friend Class AttachmentManager
    Inherits BookBase

    ''' <summary>
    ''' Returns True only when the field has no empty cell. When the field has a notNullPrompt, it
    ''' appends that prompt to prompts and leaves with the default False. Otherwise it appends
    ''' "FldName(addr,addr,...)" to emptyFields and also returns False. Any exception is swallowed
    ''' and gives False as well. rowList and colList are comma-separated rn and cn values pasted
    ''' into an IN clause, and "*" means no filter.
    ''' </summary>
    Private Function CollectFieldValues(ByRef table As XlTable, ByRef field As XlField, ByRef prompts As String, ByRef emptyFields As String, Optional ByVal rowList As String = "*", Optional ByVal colList As String = "*") As Boolean

        Dim params As CLDBCommon.cESParams
        Dim cells As String, sql As String, tableName As String, useCaseTable As Boolean, isEmpty As Boolean, rowOffset As Integer, colOffset As Integer
        Dim rs As CLDBCommon.IESRecordset = Nothing
        Try

            tableName = table.LocalName

            '下半部分和中间的表格要特殊考虑，因为有可能因行的删除而删掉了最后一行，这样如果样本中删除过行就
            '没有改行的内容了，也就没办法生成一列，所以特殊考虑从缓冲里面生成  
            useCaseTable = True
            ' Large MID and LOWER tables are read from a session buffer table named "S" + sesId +
            ' "_" + LocalName, through a separate accessor. For example, sesId "12" and LocalName
            ' "T5" give "S12_T5". Small tables and every other style are read from the case
            ' database.
            If table.Style = CESEnum_TabStyle.ESTABSTYLE_MID OrElse table.Style = CESEnum_TabStyle.ESTABSTYLE_LOWER Then
                If IsSmallTable(table) = False Then
                    '使用缓冲表
                    useCaseTable = False
                    tableName = "S" + AppState.ConnState.loginInfo.sesId + "_" + table.LocalName
                End If
            End If

            cells = ""
            params = New CLDBCommon.cESParams
            params.SetText(0, "kk", _caseKey)

            ' Non-LEFT tables are addressed by rn only, while LEFT tables are addressed by rn and
            ' cn. That is why the address loop reads a second column only for LEFT.
            If table.Style <> CESEnum_TabStyle.ESTABSTYLE_LEFT Then
                sql = "select rn from " + tableName + " where kk=? and "
                ' In the buffer table the emptiness test depends on the base type: numeric fields
                ' count only NULL as empty, and string fields also count ''. Every other type also
                ' counts a lone non-breaking space, ChrW(160). rowList and colList are not applied
                ' to the buffer table.
                If useCaseTable = False Then
                    '临时表格
                    If field.BaseType = CESEnum_BaseType.ESBT_NUMERIC Then
                        sql = sql & " (@fld is null) order by rn "
                    ElseIf field.BaseType = CESEnum_BaseType.ESBT_STRING Then
                        sql = sql & " (@fld is null or @fld='') order by rn "
                    Else
                        sql = sql & " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') order by rn "
                    End If
                Else
                    ' The case table always uses the widest emptiness test (NULL, '' or
                    ' ChrW(160)), and here rowList narrows the rows when it is not "*".
                    If rowList <> "*" Then
                        sql = sql + "rn in (" + rowList + ") and "
                    End If
                    sql = sql & " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') order by rn "
                End If

            Else
                sql = "select rn,cn from " + tableName + " where kk=? and "
                If useCaseTable = False Then
                    '临时表格
                    If field.BaseType = CESEnum_BaseType.ESBT_NUMERIC Then
                        sql = sql & " (@fld is null) order by rn,cn "
                    ElseIf field.BaseType = CESEnum_BaseType.ESBT_STRING Then
                        sql = sql & " (@fld is null or @fld='') order by rn,cn "
                    Else
                        sql = sql & " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') order by rn,cn "
                    End If
                Else
                    ' For LEFT tables a filter is added only when both lists are given; if either
                    ' one is "*", all cells are checked.
                    If (rowList <> "*") AndAlso (colList <> "*") Then
                        sql = sql + "rn in (" + rowList + ") and cn in (" + colList + ") and "
                    End If
                    sql = sql & " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') order by rn,cn "
                End If

            End If

            ' @fld is a textual placeholder for the field's column name, while kk stays a bound
            ' parameter taken from params.
            sql = Replace(sql, "@fld", field.LocalName)
            If useCaseTable = False Then
                Dim dba As CLDBCommon.IDBAccessor = DBHelper.CreateDba(AppState.ConnState, "")
                rs = dba.ExecQuery(sql, params)
            Else
                rs = Me.CaseDatabase.ExecQuery(sql, params)
            End If

            ' The fallback runs only when the case table showed no empty cell for a picture or
            ' link field. In that case it re-queries for table rows that have no case_pic or
            ' case_link entry with a non-empty path, fromNo or no.
            isEmpty = rs.rowCount = 0
            If isEmpty Then
                If useCaseTable Then
                    If field.BaseType = CESEnum_BaseType.ESBT_PICTURE OrElse field.BaseType = CESEnum_BaseType.ESBT_LINK Then
                        '实际是output表里面有数据，但是case_pic等表里面没有数据，就从case_pic里面重新获取一下，主要是解决有一些路径的存储，存储到output里面使用了临时的，导致一些模式没有自动删除等造成的
                        Using rs
                        End Using

                        Dim strSelectName As String = CStr(IIf(table.Style <> CESEnum_TabStyle.ESTABSTYLE_LEFT, "rn", "rn,cn"))
                        Dim strTableName As String = CStr(IIf(field.BaseType = CESEnum_BaseType.ESBT_PICTURE, "case_pic", "case_link"))
                        Dim strTmp As String = "(path<>''" + " or fromNo<>''" + " or no<>'')"
                        Dim f1, f2 As Integer
                        ' f1 and f2 map 1-based rn and cn to sheet coordinates. For a field at
                        ' r1=5, rn=3 maps to r = 3 + 4 = 7. LOWER tables run rn across columns, so
                        ' f1 comes from c1 and the row number is compared with c instead of r.
                        f1 = field.Rng.r1 - 1
                        f2 = field.Rng.c1 - 1
                        If table.Style = CESEnum_TabStyle.ESTABSTYLE_LOWER Then
                            f1 = field.Rng.c1 - 1
                        End If

                        sql = "select " + strSelectName + " from " + tableName + " where kk=? "
                        ' The correlated subquery refers to the outer row through the table name,
                        ' and it has its own kk placeholder, which is why the fallback binds the
                        ' case key twice.
                        sql = sql + " and not exists (select 1 from " + strTableName + " where kk=? and " + strTmp + CStr(IIf(table.Style = CESEnum_TabStyle.ESTABSTYLE_LOWER, " and c=", " and r=")) + tableName + ".rn + " + CStr(f1)
                        If table.Style = CESEnum_TabStyle.ESTABSTYLE_LEFT Then
                            sql = sql + " and c=" + tableName + ".cn + " + CStr(f2)

                        End If
                        ' Limiting to rtfId means only this field's pictures or links count as
                        ' filling a cell.
                        sql = sql + " and rtfId=" + CStr(field.fldId) + ") "

                        If table.Style <> CESEnum_TabStyle.ESTABSTYLE_LEFT Then
                            If rowList <> "*" Then
                                sql = sql + " and rn in (" + rowList + ")"
                            End If
                        Else
                            If (rowList <> "*") AndAlso (colList <> "*") Then
                                sql = sql + " and rn in (" + rowList + ") and cn in (" + colList + ")"
                            End If
                        End If

                        '按行排序
                        sql = sql + " order by " + strSelectName
                        params = New CLDBCommon.cESParams
                        params.SetText(0, "kk", _caseKey)
                        params.SetText(1, "kk2", _caseKey)
                        rs = Me.CaseDatabase.ExecQuery(sql, params)
                    End If

                End If

            End If
            ' This is also reached with the original recordset when the field is not a picture or
            ' link. An empty result there means every cell is filled.
            If rs.rowCount = 0 Then
                CollectFieldValues = True
                Exit Function
            Else

                ' A field with its own prompt reports that prompt once instead of a cell list, and
                ' emptyFields is left unchanged for it. Prompts are joined with CRLF.
                If Len(field.notNullPrompt) > 0 Then
                    If Len(prompts) > 0 Then
                        prompts = prompts + vbCrLf
                    End If
                    prompts = prompts + field.notNullPrompt
                    Exit Function
                End If

                While (Not rs.eof)
                    If Len(cells) > 0 Then
                        cells = cells + ","
                    End If

                    ' rn and cn are 1-based, so subtracting 1 gives offsets from the field's first
                    ' cell. For a MID field at r1=4, c1=2, rn=3 gives the cell at row 6, column 2.
                    ' For LOWER the same rn would give row 4, column 4. colOffset is set only for
                    ' LEFT tables, so in the last branch it stays 0 for other styles.
                    rowOffset = rs.fields(0, 1) - 1
                    If table.Style = CESEnum_TabStyle.ESTABSTYLE_LEFT Then
                        colOffset = rs.fields(1, 1) - 1
                    End If

                    If table.Style = CESEnum_TabStyle.ESTABSTYLE_MID Then
                        cells = cells + RangeParser.ToAddress(field.Rng.r1 + rowOffset, field.Rng.c1, 0, 0)
                    ElseIf table.Style = CESEnum_TabStyle.ESTABSTYLE_LOWER Then
                        cells = cells + RangeParser.ToAddress(field.Rng.r1, field.Rng.c1 + rowOffset, 0, 0)
                    Else
                        cells = cells + RangeParser.ToAddress(field.Rng.r1 + rowOffset, field.Rng.c1 + colOffset, 0, 0)
                    End If

                    rs.MoveNext()
                End While

                If Len(emptyFields) > 0 Then
                    emptyFields = emptyFields + ","
                End If
                ' Cell addresses are joined with commas inside the parentheses, and separate
                ' fields are joined by a comma, for example "Name(a1,a2),Date(a3)" in
                ' RangeParser.ToAddress format.
                emptyFields = emptyFields + field.FldName + "(" + cells + ")"

            End If
        Catch ex As Exception

        Finally
            ' Disposes whichever recordset rs holds last, the original or the fallback, even when
            ' an exception was swallowed.
            Using rs
            End Using
        End Try
    End Function

    ''' <summary>
    ''' Applies every stored format row of the case to the workbook through CalcEngine.setFldFormat
    ''' and then deletes all case_format rows of the case. It returns True on every path. With
    ''' useFieldPos, formats of RIGHT-style fields go to the field's first cell instead of the
    ''' stored coordinates.
    ''' </summary>
    Private Function ApplyCellFormats(Optional ByVal useFieldPos As Boolean = False) As Boolean
        Dim params As CLDBCommon.cESParams = New CLDBCommon.cESParams
        params.SetText(0, "kk", _caseKey)
        Dim rs As CLDBCommon.IESRecordset = CaseDatabase.ExecQuery("select sh,r,c,data,rtfId,_ROWID_ as rowId from case_format where kk=?", params)

        Using rs
            If rs.eof Then
                ApplyCellFormats = True
                Exit Function
            End If

            If _tempProperties.SaveFile Then
                '不能在这里清空图片框，假如前面生成了图片，后面不生成了，就清空了上面的图片是不对的，应该在生成的时候清空
            End If

            Dim col As Integer, row As Integer, rtfId As Integer, sheet As Integer, data As String, fld As XlField, table As XlTable

            While Not rs.eof
                sheet = rs.fields("sh")
                row = rs.fields("r")
                col = rs.fields("c")
                rtfId = rs.fields("rtfId")
                data = rs.fields("Data")

                ' Rows without a field id or without data are skipped, but the DeleteTable call
                ' after the loop still removes them.
                If rtfId = 0 Then GoTo NextFormat

                If data = "" Then GoTo NextFormat

                ' A field id that no longer resolves in _tables is skipped the same way, and its
                ' row is still deleted after the loop.
                fld = Me._tables.GetFld(rtfId)
                If fld Is Nothing Then
                    '有可能改变表格样式后，某些表格不存在了，这时就不管了
                    GoTo NextFormat
                End If
                If useFieldPos = True Then
                    table = fld.Parent
                    If table.Style = CESEnum_TabStyle.ESTABSTYLE_RIGHT Then
                        row = fld.Rng.r1
                        col = fld.Rng.c1
                    End If
                End If
                If Me.CalcEngine.setFldFormat(sheet, row, col, data) Then
                End If
NextFormat:
                rs.MoveNext()
            End While

            ' Deleting after the loop means each stored format is replayed only once, whether it
            ' was applied or skipped.
            Me.CaseDatabase.DeleteTable("case_format", params)

        End Using
        Return True
    End Function
    ''' <summary>
    ''' Public entry point. It passes only rebuild and enables the linked-table check; temp-file
    ''' keeping, cover barcodes and relocation stay off.
    ''' </summary>
    Public Function SyncPictures(Optional ByVal rebuild As Boolean = False) As Boolean


        Return SyncCasePictures(rebuild, , , , True)

    End Function
    ''' <summary>
    ''' Places every pending picture row of the case into the workbook and writes the resulting
    ''' name, size and any corrected position back to case_pic. rebuild clears all pictures first
    ''' (when SaveFile is set) and skips the picture-array collection and ApplyFieldBinding.
    ''' relocate shifts MID and LOWER pictures when the field has moved. coverBarcode shows hidden
    ''' barcode fields instead of placing their picture. checkTables finally passes the collected
    ''' picture-array data to CheckLinkedTables.
    ''' </summary>
    Private Function SyncCasePictures(Optional ByVal rebuild As Boolean = False, Optional ByVal keepTempFiles As Boolean = False, Optional ByVal coverBarcode As Boolean = False, Optional ByVal relocate As Boolean = False, Optional ByVal checkTables As Boolean = True) As Boolean
        Dim lLinkXId As New Dictionary(Of String, String)
        Dim dicLinkIdData As New Dictionary(Of String, String)

        Dim params As CLDBCommon.cESParams
        Dim sql As String
        Dim sheet, picWidth As Integer, rtfId As Integer, moved As Boolean, picHeight As Integer, rowId As String
        Dim rsPic As CLDBCommon.IESRecordset
        Dim fld As XlField
        Dim table As XlTable
        Dim row As Integer
        Dim col As Integer
        Dim hasThumbnail As Boolean
        Dim picPath As String
        Dim notUploaded As Boolean
        Dim isPattern As Boolean
        Dim picRange As CellRange

        Dim tm As String = ""
        Dim barcodeInfo As String = ""
        picRange = New CellRange

        params = New CLDBCommon.cESParams
        params.SetText(0, "kk", _caseKey)
        ' Only rows still in state 1 are read, so pictures already synced and reset to state 0 are
        ' not placed again. A thumbnail path is used instead of the full path whenever
        ' haveThumbnail is set.
        rsPic = CaseDatabase.ExecQuery("select sh,r,c,path,haveThumbnail,thumbnailPath,rtfId,_ROWID_ as rowId from case_pic" + " where kk=? and state=1", params)

        Using rsPic
            If Not rsPic.eof Then
                If rebuild And Me._tempProperties.SaveFile Then
                    CalcEngine.deletePics()
                End If

                Dim cParam As CLDBCommon.cESParams = New CLDBCommon.cESParams
                Dim fileName As String = ""

                Dim dic2DBarcode As Dictionary(Of String, ESStd2dBarCode) = New Dictionary(Of String, ESStd2dBarCode)
                Dim updateParams As CLDBCommon.cESParams = New CLDBCommon.cESParams
                Dim rsPic1 As CLDBCommon.IESRecordset = Nothing
                While Not rsPic.eof
                    sheet = rsPic.fields("sh")
                    row = rsPic.fields("r")
                    col = rsPic.fields("c")
                    rtfId = rsPic.fields("rtfId")
                    rowId = rsPic.fields("rowId")
                    hasThumbnail = rsPic.fields("haveThumbnail")
                    If hasThumbnail = True Then
                        picPath = rsPic.fields("thumbnailPath")
                    Else
                        picPath = rsPic.fields("path")
                    End If

                    ' Rows with no row or no path are skipped. The cleanup delete after the loop
                    ' removes those with r = 0 or with both paths empty.
                    If row <= 0 Then GoTo NextPicture
                    If Len(picPath) = 0 Then GoTo NextPicture
                    If rtfId = 0 Then
                        '需要找域的，主要是旧格式下，从头上传数据如果图片没资料域编号，特殊处理，直接根据坐标找，因为如果有资料域的，只要编号录入了，坐标是不可选的
                        '所以可以用rng是否包含该坐标判别是否是该域
                        cParam.Clear()
                        ' The lookup uses the template id and matches the field whose RF..RT and
                        ' CF..CT range contains the stored sheet cell. If nothing matches, rtfId
                        ' stays 0.
                        cParam.SetText(0, "rtId", TemplateRtId)
                        cParam.SetInt(1, "sh", sheet)
                        cParam.SetInt(2, "r", row)
                        cParam.SetInt(3, "c", col)
                        sql = "select rtfId from ES_v_rtfs where rtId=? and sheetId=? and ? between RF and RT and ? between CF and CT "
                        rsPic1 = Me.CaseDatabase.ExecQuery(sql, cParam)
                        Using rsPic1
                            If rsPic1.eof = False Then
                                rtfId = rsPic1.fields(0)
                            End If
                        End Using
                    End If
                    fld = Me._tables.GetFld(rtfId)
                    If fld Is Nothing Then
                        '这个判断是避免数据中没删除干净
                        '当续传第二个表格进来的时候，可能删除了页面，字段部分情况下并没删除，只是将主索引表里面的_bscfied字段改变了，
                        '会导致生成了页面字段，数据没删除，但是案例主索引里面的该案例页面该表格已经被删除了，就读取不到了，这样要忽略掉，否则报错
                        GoTo NextPicture
                    End If
                    ' Only picture fields are handled here; rows resolving to other field types
                    ' are skipped.
                    If fld.BaseType <> CESEnum_BaseType.ESBT_PICTURE Then GoTo NextPicture

                    moved = False
                    table = fld.Parent
                    ' A RIGHT-style field is a single cell, so its picture is pinned to the
                    ' field's first cell. moved makes the update below rewrite r and c in
                    ' case_pic.
                    If table.Style = CESEnum_TabStyle.ESTABSTYLE_RIGHT Then
                        If (row = fld.Rng.r1) = False Or (col = fld.Rng.c1) = False Then
                            row = fld.Rng.r1
                            col = fld.Rng.c1
                            moved = True
                        End If
                    ElseIf table.Style = CESEnum_TabStyle.ESTABSTYLE_MID OrElse table.Style = CESEnum_TabStyle.ESTABSTYLE_LOWER Then


                        '签名是自动生成的，每次变动都会重新生成，不同在封面或表格后面生成的位置不一样，因此最好在第一步保存的时候保存到草稿中，第二步发送的时候不更新位置
                        If (relocate = True) OrElse (fld.isSignature AndAlso Not rebuild) Then
                            '对于中间及下方的表格，如果名称域的相对位置发生变化那么整个表格都要变化了
                            Dim rtf As ESRtField = Me.RtFields.FindFld(rtfId)

                            ' rtf.Rf and rtf.Cf hold the stored title position and fld.Rng the
                            ' current one, and the picture is shifted by their difference. For
                            ' example, Rf=10, r1=12 and row 15 give 15 - (10 - 12) = 17.
                            If rtf.Rf <> fld.Rng.r1 OrElse rtf.Cf <> fld.Rng.c1 Then
                                '标题的相对位置改变了，则更改该表格的所有坐标
                                row = row - (rtf.Rf - fld.Rng.r1)
                                col = col - (rtf.Cf - fld.Rng.c1)
                                moved = True
                            End If
                        End If
                    End If

                    ' A hidden barcode field is only shown here. Its row is neither placed nor
                    ' updated in this pass, but it is still reset to state 0 after the loop.
                    If coverBarcode AndAlso fld.StdType = CESEnum_StdType.ESBarcode AndAlso Not IsFieldShown("F" & fld.fldId.ToString) _
                        Then
                        '新生成的封面二维码 2010.10.25
                        ShowDataOnFields("T" & table.TabId & ":F" & fld.fldId.ToString, True, False, False)

                    Else
                        If row = 0 Then GoTo NextPicture

                        If rebuild = False Then
                            ' Items of a picture array are collected through AddPictureArrayItem
                            ' into the shared dictionaries, tm and barcodeInfo, and a failed item
                            ' skips the whole row. picRange grows to the bounding box of all items
                            ' on the sheet of the first item, and items on other sheets do not
                            ' widen it.
                            If IsPictureArray(fld) Then
                                If AddPictureArrayItem(picPath, row, col, fld, dic2DBarcode, lLinkXId, tm, dicLinkIdData, barcodeInfo, "") = False Then
                                    GoTo NextPicture
                                End If

                                If picRange.r1 = 0 Then
                                    picRange.SetRng(row, col, -1, -1, fld.sheetId)
                                Else
                                    If fld.sheetId = picRange.sheetIdx Then
                                        With picRange
                                            .r1 = ArrayHelper.MinValue(.r1, row)
                                            .c1 = ArrayHelper.MinValue(.c1, col)
                                            .r2 = ArrayHelper.MaxValue(.r2, row)
                                            .c2 = ArrayHelper.MaxValue(.c2, col)
                                        End With
                                    End If
                                End If
                            End If
                        End If

                        ' notUploaded is False only when this rtfId appears in the comma-separated
                        ' LastMessage list.
                        notUploaded = IsRtfIdAllowed(rtfId)
                        isPattern = False
                        If fld.StdType = CESEnum_StdType.ESPattern Then
                            isPattern = True
                        End If

                        '这种情况不需要清除，因为二维码生成后就被清除了，可以一个个生成删掉
                        If rebuild = False Then

                            ApplyFieldBinding(fld, sheet, row, col, picPath, "", True)


                        End If
                        RegisterFieldPath(fld, picPath)
                        Dim bsign As Boolean = False
                        Dim sign As String = ""
                        ' A barcode field with a floating sign passes the sign style of its first
                        ' standard item.
                        If fld.StdType = CESEnum_StdType.ESBarcode AndAlso fld.m_oFldStdList.Item(0).FldSign.Float Then
                            bsign = True
                            sign = fld.m_oFldStdList.Item(0).FldSign.Style
                        End If

                        ' The values of fileName, picWidth and picHeight after this call are what
                        ' the following update writes back to the row.
                        If CalcEngine.AddPicture(sheet, row, col, picPath, fileName, notUploaded, isPattern, fld.fld2dBarcodeType, fld.StdType <> CESEnum_StdType.ESBarcode, picWidth, picHeight, bsign, sign) Then
                        End If

                        If keepTempFiles Then
                            '目前只有生成二维码图片的时候需要生成前查询，这样就不影响全局的数据了
                            TempFiles.Add(picPath)
                        End If

                        sql = "update case_pic set name=?,w=?,h=?"

                        ' r and c are rewritten only for pictures whose position was corrected
                        ' above. Both are integers concatenated into the statement.
                        If moved Then
                            sql += ",r = " & row & ",c = " & col
                        End If
                        sql = sql & " where kk=? and rowid=?"

                        ' updateParams is reused across iterations; each call sets the same five
                        ' indexes, so no stale value from an earlier row remains. rowid identifies
                        ' the exact row read.
                        updateParams.SetText(0, "name", fileName)
                        updateParams.SetInt(1, "w", picWidth)
                        updateParams.SetInt(2, "h", picHeight)
                        updateParams.SetText(3, "kk", _caseKey)
                        updateParams.SetText(4, "ROWID", rowId)
                        CaseDatabase.ExecSql(sql, updateParams)
                    End If

NextPicture:
                    rsPic.MoveNext()
                End While
            End If
        End Using

        ' The delete must run before the state reset, because it only looks at state=1 rows. Run
        ' the other way round, unusable rows would stay in the table.
        sql = "delete from case_pic where kk = ? and state = 1 and (r = 0 or (path = '' and thumbnailPath = ''))"
        CaseDatabase.ExecSql(sql, params)


        'state是设置为0表示当前所有的图片(newd，update的都包括，deleted的包括封面部分二维码)都已经更新到case_pic表中，目的为封面的二维码可以单独一个个删除
        '而封面的现在是，将所有enum_state=3的直接删除掉 2010.10.25
        sql = "update case_pic set state=0 where kk=?"
        CaseDatabase.ExecSql(sql, params)


        ' The array data gathered above, including the bounding range in picRange, is handed on so
        ' linked tables can be checked against these pictures.
        If checkTables Then
            '需要检测表格
            CheckLinkedTables(lLinkXId, tm, dicLinkIdData, barcodeInfo, True, picRange, True)
        End If
        Return True
    End Function
    ''' <summary>
    ''' LastMessage is treated as a comma-separated id list, and wrapping both sides in commas
    ''' avoids partial matches. With "12,35", rtfId 3 searches ",3," in ",12,35," and returns True,
    ''' while rtfId 35 returns False. An empty LastMessage allows every id.
    ''' </summary>
    Private Function IsRtfIdAllowed(ByVal rtfId As Integer) As Boolean
        If Len(LastMessage) = 0 Then
            IsRtfIdAllowed = True
        Else
            IsRtfIdAllowed = InStr(1, "," & LastMessage & ",", "," & rtfId & ",") <= 0
        End If
    End Function
    ''' <summary>
    ''' Removes links over the whole range of every link field in every table, on the sheet of that
    ''' field's table. Both loops are 1-based.
    ''' </summary>
    Private Sub DeleteAllLinks()
        Dim tableIndex As Integer, sheet As Integer, fieldIndex As Integer, rng As CellRange, fld As XlField, table As XlTable

        For tableIndex = 1 To _tables.Count
            table = _tables.Item(tableIndex)
            sheet = table.SheetId
            For fieldIndex = 1 To table.FieldNum
                fld = table.Item(fieldIndex)
                If fld.BaseType = CESEnum_BaseType.ESBT_LINK Then
                    rng = fld.Rng
                    CalcEngine.deleteLinks(sheet, rng.r1, rng.c1, rng.r2, rng.c2)
                End If
            Next fieldIndex
        Next tableIndex
    End Sub
    ''' <summary>
    ''' Removes the picture from the sheet through XlOperator, then deletes the case_pic rows of
    ''' this case that match name, sheet, row and column.
    ''' </summary>
    Public Sub DeletePicture(ByVal fileName As String, ByVal sheet As Integer, ByVal row As Integer, ByVal col As Integer, Optional ByVal force As Boolean = False)
        Dim sql As String, params As CLDBCommon.cESParams
        AppState.XlOperator.deletePic(fileName, sheet, row, col, force)

        sql = "delete from case_pic where kk=? and name=? and sh=? and r = ? and c = ?"
        params = New CLDBCommon.cESParams
        params.SetText(0, "kk", _caseKey)
        params.SetText(1, "name", fileName)
        params.SetInt(2, "sh", sheet)
        params.SetInt(3, "r", row)
        params.SetInt(4, "c", col)
        CaseDatabase.ExecSql(sql, params)
    End Sub

    ''' <summary>
    ''' Applies the picture pattern to links. It reads the pending case_link rows, places each
    ''' through CalcEngine.AddLink, then deletes unusable rows and resets all rows of the case to
    ''' state 0. With rebuild and SaveFile, existing links are cleared first.
    ''' </summary>
    Private Function SyncCaseLinks(Optional ByVal rebuild As Boolean = False, Optional ByVal linkOption As Boolean = False) As Boolean
        Dim params As CLDBCommon.cESParams = New CLDBCommon.cESParams
        params.SetText(0, "kk", _caseKey)
        Dim rsLink As CLDBCommon.IESRecordset = CaseDatabase.ExecQuery("select * from case_link where kk=? and state = 1", params)

        Using rsLink
            If Not rsLink.eof Then
                If rebuild And Me._tempProperties.SaveFile Then
                    DeleteAllLinks()
                End If

                Dim col As Integer, row As Integer, sheet As Integer, display, path As String, fld As XlField, table As XlTable
                Dim dicSheetIds As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
                While Not rsLink.eof

                    sheet = rsLink.fields("sh")
                    row = rsLink.fields("r")
                    col = rsLink.fields("c")


                    If row = 0 Then GoTo NextLink


                    path = rsLink.fields("path")
                    display = rsLink.fields("display")

                    ' For url rows the display text is used as the link target as well.
                    If rsLink.fields("type") = "url" Then path = display

                    Dim rtfId As Integer = rsLink.fields("rtfId")


                    fld = Me._tables.GetFld(rtfId)
                    If fld Is Nothing Then
                        '有可能改变表格样式后，某些表格不存在了，这时就不管了
                        GoTo NextLink
                    End If
                    ' A row is kept when its field is a link field or is flagged isUrl; all others
                    ' are skipped.
                    If (fld.BaseType <> CESEnum_BaseType.ESBT_LINK) And (Not fld.isUrl) Then
                        GoTo NextLink
                    End If
                    table = fld.Parent
                    ' Like pictures, links of RIGHT-style fields are pinned to the field's first
                    ' cell, but the stored coordinates are not rewritten here.
                    If table.Style = CESEnum_TabStyle.ESTABSTYLE_RIGHT Then
                        row = fld.Rng.r1
                        col = fld.Rng.c1
                    End If

                    If row = 0 Then GoTo NextLink

                    ' In view-only mode each sheet receives one SetRngLocked call on cell (1,1)
                    ' before its first link. dicSheetIds records which sheets have been handled.
                    If Me.ViewOnly AndAlso (Not dicSheetIds.ContainsKey(sheet)) Then
                        Me.CalcEngine.SetRngLocked(sheet, 1, 1, 1, 1, False, True, CType(-1, ObtaTor.CESEnum_SetPromptStyleType))
                        dicSheetIds.Add(sheet, 0)
                    End If

                    Me.RegisterFieldPath(fld, path)
                    ' The prompt style passed is -1 in view-only or preview mode, or when the
                    ' field is locked, and 0 otherwise.
                    If CalcEngine.AddLink(sheet, row, col, path, display, linkOption, False, 0, 0, IIf(Me.ViewOnly OrElse Me.PreviewMode OrElse fld.isLock, CType(-1, ObtaTor.CESEnum_SetPromptStyleType), CType(0, ObtaTor.CESEnum_SetPromptStyleType))) Then
                    End If
NextLink:
                    rsLink.MoveNext()
                End While
            End If
        End Using

        Dim sql As String

        'state是设置为0表示当前所有的链接(newd，update的都包括，deleted的包括封面部分二维码)都已经更新到case_link表中，目的为封面的二维码可以单独一个个删除
        '而封面的现在是，将所有enum_state=3的直接删除掉 2011.03.28
        sql = "delete from case_link where kk=? and state = 1 and (r = 0 or path = '')"
        CaseDatabase.ExecSql(sql, params)

        sql = "update case_link set state = 0 where kk=?"
        CaseDatabase.ExecSql(sql, params)

        Return True
    End Function
    ''' <summary>
    ''' Saves all tables first, then records a changed signature entry for the field in _signInfos,
    ''' creating the collection on first use. The entry is keyed "F" + fieldId, and an existing
    ''' entry is removed before adding, so each field keeps one entry.
    ''' </summary>
    Public Function AddSignInfo(ByVal fieldId As Integer, ByVal rtId As String, ByVal rttId As Integer, ByVal signId As Integer) As Boolean
        Call SaveAllTables(False, False)
        If _signInfos Is Nothing Then
            _signInfos = New ESSignRcInfos()
        End If
        Dim info As ESSignRcInfo = New ESSignRcInfo()
        info.RtfId = fieldId
        info.RtId = rtId
        info.RttId = rttId
        info.SignId = signId
        info.changed = True
        If (_signInfos.ContainsKey("F" + info.RtfId.ToString)) Then
            _signInfos.Remove("F" + info.RtfId.ToString)
        End If
        _signInfos.Add("F" + info.RtfId.ToString, info, 0)
    End Function
    ''' <summary>
    ''' Returns the barcode for the id, from cache when present. Otherwise it loads the barcode
    ''' through a repository connected with AppState.ConnState. A missing barcode raises an error
    ''' carrying the repository's number and description. A loaded barcode is added to cache only
    ''' when a dictionary was passed, so a Nothing cache loads the barcode on every call.
    ''' </summary>
    Private Function GetBarCode(ByVal barcodeId As Integer, ByRef cache As Dictionary(Of String, ESStd2dBarCode)) As ESStd2dBarCode
        Dim notCached As Boolean
        Dim result, barcode As ESStd2dBarCode, repo As ESStd2dBarCodeRepo = New ESStd2dBarCodeRepo()

        If cache Is Nothing Then
            notCached = True
        Else
            notCached = (Not cache.ContainsKey(barcodeId))
        End If
        If (notCached) Then
            barcode = New ESStd2dBarCode()
            repo.Connect(AppState.ConnState, "", "")
            barcode = repo.GetOne(barcodeId)
            If (barcode Is Nothing) Then
                Err.Raise(repo.ErrNumber, , repo.ErrDescription)
            End If
            If (cache Is Nothing) Then

            Else
                cache.Add(barcodeId, barcode)
            End If
        Else
            barcode = cache.Item(barcodeId)
        End If
        result = barcode
        GetBarCode = result
    End Function
End Class
