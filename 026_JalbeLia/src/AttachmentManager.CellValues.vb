' Reads field values from the calculation engine's sheet ranges, normalizes them by field base
' type, and writes them to the case database. SaveTableRows walks a table's fields, drops link
' fields outside the apply state's table list and fields named in the apply state's Tag,
' normalizes and optionally validates each field's first cell, and updates table "T" plus TabId
' for the current case key. It then calls ConvertPicturesToBase64, which reads the same Tag
' through BuildFieldMap and turns stored attachment files into Base64 text in the local tables.
' FillColumnValues loads a field's range, optionally clipped to a limit range, into one slot of
' caller-owned value and formula arrays. All of these share _applyState, _caseKey, _tables and the
' CaseDatabase connection.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports CLDBCommon
Imports ESCore3

Partial Friend Class AttachmentManager
    Inherits BookBase

    '20121208
    '对值进行过滤
    Friend Sub NormalizeCellValue(ByRef value As Object, baseType As CESEnum_BaseType, Optional ByRef isNull As Boolean = False, Optional zeroIsNull As Boolean = True, Optional timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.tmFull, Optional ignoreChars As String = "")
        ' Work only happens when the caller passes isNull as True. The routine then clears isNull
        ' only when the value is usable, so callers must set it to True before each call.
        Dim isValid As Boolean
        If IsError(value) Then value = ""
        If CStr(value) = ChrW(160) Then value = "" '20120802
        If isNull Then
            If IsDBNull(value) = False Then
                If IsNothing(value) = False Then
                    If baseType = CESEnum_BaseType.ESNumber Then
                        ' For numbers, any numeric non-zero value clears isNull, and zero clears
                        ' it only when zeroIsNull is False. Blank or non-numeric text leaves
                        ' isNull True and the value unchanged. For example, 0 with zeroIsNull
                        ' False gives isNull False, while "" stays null.
                        If IsNumeric(value) = True Then
                            If value <> 0 Then
                                isNull = False
                            ElseIf zeroIsNull = False Then
                                isNull = False
                            End If
                        End If
                    ElseIf baseType = CESEnum_BaseType.ESTime Then
                        '20110426
                        'time 的格式还不一致，有可能只有时间没有日期
                        '20130402 日期插入数据库的值
                        If (Trim(value) = "") Or (value = "0") Then
                            isValid = False
                        ElseIf IsDate(value) = True Then
                            If CDate(value).ToOADate() <= 0 Then
                                isValid = False
                            Else
                                isValid = True
                            End If
                        ElseIf IsNumeric(value) = True Then
                            value = ValueConverter.F_NumToDate(value, 0, timeFmt)
                            If value IsNot Nothing AndAlso CStr(value).Length > 0 AndAlso IsDate(CDate(value)) = True Then
                                isValid = True
                            Else
                                isValid = False
                            End If
                        Else
                            isValid = False
                        End If
                        If (isValid = True) Then
                            isNull = False
                        Else
                            '20130507 如果是文字则设置为空，否则SQL写入可能会不正常
                            value = Nothing
                            isNull = True
                        End If
                    Else
                        '20120306 之前的函数都没处理忽略字符这个事情，都由上层处理，如果在上层没有输入忽略字符就写入到数据里面，
                        '会导致看到一些外面的值在数据库是0的值。
                        PubFunc.IgnoreChar(ignoreChars, value)
                        ' After the ignore characters are stripped, an empty string keeps isNull
                        ' True. Otherwise isNull becomes True only for "0" with zeroIsNull set.
                        ' For example, "0" with zeroIsNull True is null, and "abc" is not null.
                        If Len(value) > 0 Then
                            isNull = (zeroIsNull And (CStr(value) = "0"))
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    '批量设置
    Private Sub FillColumnValues(ByRef field As XlField, ByRef values() As Object, ByRef formulas() As Object, index As Integer, Optional limitToRange As Boolean = False, Optional ByRef limitRng As CellRange = Nothing, Optional tabStyle As CESEnum_TabStyle = CESEnum_TabStyle.ESTabNone, Optional withFormula As Boolean = False, Optional validate As Boolean = False)
        ' The start and end default to the whole field range. They are narrowed only when a limit
        ' range on the same sheet overlaps the field along the axis that the table style repeats
        ' on.
        Dim rowStart As Integer = field.Rng.r1, colStart As Integer = field.Rng.c1, rowEnd As Integer = field.Rng.r2, colEnd As Integer = field.Rng.c2
        Dim fldRng As CellRange = field.Rng.Clone()
        If limitToRange = True AndAlso limitRng IsNot Nothing Then
            If fldRng.sheetIdx = limitRng.sheetIdx Then
                If tabStyle = CESEnum_TabStyle.ESTabLevel OrElse (tabStyle = CESEnum_TabStyle.ESTabBIFF AndAlso field.headMark = 1) Then
                    ' Level tables (and BIFF fields with headMark 1) are clipped by rows. For
                    ' example, field rows 5–20 with limit rows 10–30 give rows 10–20. A limit that
                    ' does not overlap leaves the full field range.
                    If limitRng.r2 >= fldRng.r1 AndAlso limitRng.r1 <= fldRng.r2 Then
                        rowStart = ArrayHelper.Max(limitRng.r1, fldRng.r1)
                        rowEnd = ArrayHelper.Min(limitRng.r2, fldRng.r2)
                    End If
                ElseIf tabStyle = CESEnum_TabStyle.ESTabList OrElse (tabStyle = CESEnum_TabStyle.ESTabBIFF AndAlso field.headMark = 2) Then
                    If limitRng.c2 >= fldRng.c1 AndAlso limitRng.c1 <= fldRng.c2 Then
                        colStart = ArrayHelper.Max(limitRng.c1, fldRng.c1)
                        colEnd = ArrayHelper.Min(limitRng.c2, fldRng.c2)
                    End If
                ElseIf tabStyle = CESEnum_TabStyle.ESTabBIFF AndAlso field.headMark = 0 AndAlso limitRng.r2 >= fldRng.r1 AndAlso limitRng.r1 <= fldRng.r2 AndAlso
                    limitRng.c2 >= fldRng.c1 AndAlso limitRng.c1 <= fldRng.c2 Then
                    rowStart = ArrayHelper.Max(limitRng.r1, fldRng.r1)
                    rowEnd = ArrayHelper.Min(limitRng.r2, fldRng.r2)
                    colStart = ArrayHelper.Max(limitRng.c1, fldRng.c1)
                    colEnd = ArrayHelper.Min(limitRng.c2, fldRng.c2)
                End If
                ' SetRng runs on the clone, so field.Rng itself is never narrowed. Both the value
                ' read and the formula read use the clipped range.
                fldRng.SetRng(rowStart, colStart, rowEnd, colEnd, -1)
            End If
        End If

        values(index) = GetRangeValue(fldRng)

        '20110720
        If validate Then
            Dim cellVal As Object
            Dim isNull As Boolean
            Dim rr, cc As Integer

            ' Loops from index 1 to the upper bound, so validation assumes the engine's 1-based
            ' two-dimensional layout for this slot.
            For rr = 1 To UBound(values(index), 1)
                For cc = 1 To UBound(values(index), 2)
                    isNull = True
                    cellVal = values(index)(rr, cc)
                    '20110818
                    '20110707
                    Dim origVal As Object = cellVal
                    ' Number and time cells are only checked here, and their normalized values are
                    ' not written back to the array. Only note cells are stored back, with the
                    ' field's ignore characters removed. Passing zeroIsNull False means a numeric
                    ' zero counts as a value.
                    If field.BaseType = ESCore3.CESEnum_BaseType.ESNumber Then
                        NormalizeCellValue(cellVal, field.BaseType, isNull, False, field.TimeFmt, "")
                        If cellVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(cellVal) AndAlso Not IsNumeric(cellVal) Then
                            Err.Raise(-1, , ResourceText.Format(ResourceText.GetText("R54954", "@ 列是数字类型，值 @ 无效。"), field.FldName, cellVal))
                        End If
                    ElseIf field.BaseType = ESCore3.CESEnum_BaseType.ESTime Then
                        NormalizeCellValue(cellVal, field.BaseType, isNull, False, field.TimeFmt, "")
                        ' The error message shows the original cell text. After normalization, an
                        ' invalid time is set to Nothing, so it would not pass the IsDate test.
                        If origVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(cellVal) AndAlso Not IsDate(cellVal) Then
                            Err.Raise(-1, , ResourceText.Format(ResourceText.GetText("R54955", "@ 列是时间类型，值 @ 无效。"), field.FldName, origVal))
                        End If
                    ElseIf field.BaseType = ESCore3.CESEnum_BaseType.ESNote Then
                        NormalizeCellValue(cellVal, field.BaseType, isNull, False, field.TimeFmt, field.IgnoreChar)
                        values(index)(rr, cc) = cellVal
                    End If
                Next
            Next

        End If

        If withFormula = True Then
            ' Formulas are fetched into the same index as the values, so values and formulas stay
            ' paired by field position.
            formulas(index) = CalcEngine.GetRngFormula_(fldRng.sheetIdx, fldRng.r1, fldRng.c1, fldRng.r2, fldRng.c2)
        End If
    End Sub

    '20070302
    '这个函数是得到多个字段的值，因为有多个字段，只需要取多个字段的第一个值，而不必要每个值都检查公式
    '对于这种情况，应该在一定程度上把多个循环合并提高效率，同时也符合数据库的记录和字段的关系
    '第一数组存放字段，第二个数组存放值
    Private Function BuildHeadMarkFieldList(ByRef table As XlTable, mark As Integer, fieldList As String, ByRef firstFldId As String) As String
        Dim fields() As String = Nothing
        Dim fld As XlField
        Dim result As String
        Dim i As Integer
        ' With no fieldList, every field is visited by its 1-based position. With a fieldList, the
        ' loop count becomes the number of listed entries.
        Dim count As Integer = table.FieldNum
        '20070314
        '如果输入了字段，那么循环次数要相应调整
        If Len(fieldList) > 0 Then
            fields = Split(fieldList, ",")

            count = UBound(fields) + 1
        End If
        Dim ids As String = ""
        ' When fieldList is given, its entries are bare ids looked up as "F" plus the id. The
        ' result joins the matching fldIds with commas.
        For i = 1 To 0 + count
            If IsArray(fields) Then
                fld = table("F" & (fields)(i - 1))
            Else
                fld = table(i)
            End If
            With fld
                ' A field is kept only when its headMark equals mark. For example, fields 3 and 5
                ' with that mark give "3,5", and firstFldId becomes 3. When nothing matches, the
                ' result is "" and firstFldId keeps whatever the caller passed in.
                If .headMark = mark Then
                    If Len(ids) > 0 Then
                        ids = ids & ","
                    End If
                    ' The comma has already been appended for every later match, so this is true
                    ' only for the first matching field.
                    If Len(ids) = 0 Then
                        '添加@1用到，用于hz表达式函数取得表体字段
                        firstFldId = .fldId
                    End If
                    ids = ids & .fldId
                End If
            End With
        Next
        result = ids
        Return result
    End Function

    '20100911
    '设置连接字段的值
    Friend Function SaveTableRows(Optional ByVal table As XlTable = Nothing, Optional ByVal fieldList As String = "", Optional ByVal validate As Boolean = False) As Boolean
        Dim fieldNames() As String = Nothing, allFields As Boolean, isNull As Boolean, i As Integer, setCount As Integer, count As Integer
        Dim fld As XlField, cellVal As Object
        Dim origVal As Object, tableName As String, setParams As cESParams, whereParams As cESParams, fldItem As XlField

        ' Here fieldList entries are used directly as table keys, and the link check looks for "F"
        ' plus the id in the same list. The names are therefore expected to carry the "F" prefix
        ' already.
        If Len(fieldList) = 0 Then
            allFields = True
            count = table.FieldCount
        Else
            allFields = False '20120804
            fieldNames = Split(fieldList, ",")
            count = fieldNames.Length
        End If

        '20121105
        If _applyState.TableName <> "*" Then
            For i = 1 To table.FieldNum
                fldItem = table(i)
                If Not PubFunc.ItemExists(fldItem.fldId, _applyState.TableName, ",") Then
                    If fldItem.BaseType = CESEnum_BaseType.ESLink Then
                        If allFields OrElse PubFunc.ItemExists("F" & fldItem.fldId, fieldList, ",") Then
                            count = count - 1
                        End If
                    End If
                End If
                fldItem = Nothing
            Next
        End If

        tableName = "T" & table.TabId

        Dim curFld As XlField
        Dim rowsAffected As Integer?
        If count > 0 Then
            setCount = 0
            setParams = New cESParams
            ' count is reset to the real loop length. The pass above only served to skip all
            ' database work when every listed field was an excluded link.
            If allFields = True Then
                count = table.FieldNum
            Else
                count = fieldNames.Length
            End If
            For i = 1 To count
                If allFields = True Then
                    fld = table(i)
                Else
                    fld = table(fieldNames(i - 1))
                End If
                curFld = fld
                '20121113
                If _applyState.TableName <> "*" AndAlso Not PubFunc.ItemExists(curFld.fldId, _applyState.TableName, ",") Then
                    If curFld.BaseType = CESEnum_BaseType.ESLink Then
                        '20121107
                        If allFields OrElse PubFunc.ItemExists("F" & curFld.fldId, fieldList, ",") Then
                            Continue For
                        End If
                    End If
                End If

                '20121107
                If IsFieldMarked(fld.fldId) Then
                    Continue For
                End If

                ' Only fields whose Status is True are written, and only their first cell is read.
                ' The SET list therefore holds one scalar per field.
                If curFld.Status = True Then
                    cellVal = GetRangeValue(curFld.Rng, True)
                    '20121018
                    origVal = cellVal
                    isNull = True '检查是否是禁用带出，若禁用值为空，显示值设为原值
                    NormalizeCellValue(cellVal, curFld.BaseType, isNull, False, curFld.TimeFmt, curFld.IgnoreChar)

                    '20110720
                    If validate Then
                        If curFld.BaseType = ESCore3.CESEnum_BaseType.ESNumber Then
                            If cellVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(cellVal) AndAlso Not IsNumeric(cellVal) Then
                                Err.Raise(-1, , ResourceText.Format(ResourceText.GetText("R54954", "@ 列是数字类型，值 @ 无效。"), fld.FldName, cellVal))
                            End If
                        ElseIf curFld.BaseType = ESCore3.CESEnum_BaseType.ESTime Then
                            If origVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(cellVal) AndAlso Not IsDate(cellVal) Then
                                Err.Raise(-1, , ResourceText.Format(ResourceText.GetText("R54955", "@ 列是时间类型，值 @ 无效。"), fld.FldName, origVal))
                            End If
                        End If
                    End If

                    ' setCount is the position of this parameter in the SET list. It is
                    ' incremented only after a column is added, so positions stay contiguous when
                    ' fields are skipped.
                    DBHelper.SetColObject(setParams, "F" & curFld.fldId, cellVal, ToDataType(curFld.BaseType), isNull, Nothing, False, setCount)
                    setCount = setCount + 1
                End If
                curFld = Nothing
            Next

            '设置数据库记录
            If setCount > 0 Then
                whereParams = New cESParams
                whereParams.SetText(0, "kk", _caseKey, False, False, Nothing)
                CaseDatabase.UpdateTable(tableName, setParams, whereParams, Nothing, Nothing, rowsAffected)
            End If

            '20150729 SaveTableRows函数会从sheet表更新到数据表，需要更新附件
            ConvertPicturesToBase64(table, fieldList)
        End If

        ' Always returns True. Invalid values stop the method through Err.Raise instead of a False
        ' result.
        SaveTableRows = True
    End Function

    '20121107
    '检查该列是否是排除带出列，即不带出的列
    Private Function IsFieldMarked(ByVal fldId As Integer) As Boolean

        ' The same Tag pairs drive BuildFieldMap, so the fields skipped by SaveTableRows here are
        ' the ones ConvertPicturesToBase64 may write. An empty Tag marks no field, and entries
        ' without a colon never match.
        Dim tag As String = _applyState.Tag

        If String.IsNullOrEmpty(tag) Then
            Return False
        End If

        ' Matches the field id after the colon of each pair in Tag, so "0:5,1:7" marks fields 5 and 7 as not
        ' carried over.
        For Each cinfo As String In tag.Split(","c)
            Dim parts As String() = cinfo.Split(":"c)
            If parts.Length > 1 AndAlso parts(1) = fldId.ToString() Then Return True
        Next
        Return False
    End Function

    '20121201
    '获取本张表中有附件field在数据中的列号
    '返回列号对应的字段编号
    '字段编号的服务如下，是多页中所有表附件的总长度
    '例如第一个表有两个附件，第二个表有一个，则多页查询产生的数据只有三列
    'F0  F1    F2 
    'A1  A2    A3 
    Private Function BuildFieldMap(ByVal table As XlTable) As Dictionary(Of Integer, Integer)
        Dim tag As String = _applyState.Tag
        Dim dic As New Dictionary(Of Integer, Integer)

        If String.IsNullOrEmpty(tag) Then
            Return dic
        End If

        ' Each Tag entry is read as "seq:fldId". The map key is the field id after the colon, and
        ' the value is the number before it. For example, "0:5,1:7", with both fields in this
        ' table, gives {5→0, 7→1}.
        Dim arr As String() = tag.Split(","c)
        Dim seq As Integer '序号
        Dim fldId As Integer '附件字段编号

        For Each cinfo As String In arr

            seq = CInt(cinfo.Split(":"c)(0))
            fldId = CInt(cinfo.Split(":"c)(1))

            '有可能有的fldId字段不存在了
            Dim fld As XlField = _tables.GetFld(fldId)
            ' Pairs whose field belongs to another table are skipped. For a repeated field id, the
            ' first pair wins.
            If fld.Parent IsNot table Then Continue For
            If dic.ContainsKey(fldId) Then Continue For

            dic.Add(fldId, seq)
        Next

        Return dic
    End Function

    '2015-1-20
    '保存本地的文件路径。
    Private Sub ConvertPicturesToBase64(ByVal table As XlTable, Optional ByVal fieldList As String = "")

        Dim dic As Dictionary(Of Integer, Integer) = Me.BuildFieldMap(table)

        If dic Is Nothing OrElse dic.Count = 0 Then Return

        ' A transaction is opened only when none is active, and only that transaction is committed
        ' or rolled back here. A caller's outer transaction is left to the caller.
        Dim needTrans As Boolean = CaseDatabase.inTrans

        If Not needTrans Then CaseDatabase.BeginTrans()

        Try

            Dim filePath As String = ""

            Dim dictFile As New Dictionary(Of String, String)
            Dim sql As String = "select path from {0} where kk=? and rtfId={1} and r={2} and c={3}"
            Dim args As New cESParams
            Dim params As New cESParams
            Dim rowsAffected As Integer?

            ' The same case key parameter is reused by the path lookups and the row queries below.
            params.SetText(0, "kk", _caseKey, False, False, Nothing)

            Dim dal As New ESCasePic
            dal.Connect(AppState.ConnState, "", "")

            Dim fldIdx_SheetFld As Integer '附件保存路径的字段序号

            For Each fldIdx As Integer In dic.Keys
                ' With a fieldList, only attachment fields listed as "F" plus id are converted.
                If fieldList <> "" AndAlso Not PubFunc.ItemExists("F" & fldIdx, fieldList, ",") Then Continue For

                '得到代表附件的字段
                Dim fld_Idx As XlField = _tables.GetFld(fldIdx)
                ' The map value is used as a second field id. Its field supplies the sheet
                ' position and picture/link type used to find the stored file, and it serves as
                ' rtfId in the path query.
                fldIdx_SheetFld = dic.Item(fldIdx)
                Dim fld_Code As XlField = _tables.GetFld(fldIdx_SheetFld)
                Dim value_NeedCompute As Object

                If table.Style = CESEnum_TabStyle.ESTabNormal Then
                    Dim isComputeVal As Boolean = False
                    value_NeedCompute = GetRangeValue(fld_Idx.Rng, True)

                    ' "Base64Code" in the cell means the content is already stored, so the field
                    ' is skipped.
                    If value_NeedCompute IsNot Nothing AndAlso value_NeedCompute.ToString() = "Base64Code" Then
                        Continue For
                    End If

                    '如果还是base64Code_NeedCompute那么先不管，等检测到后再计算。
                    If value_NeedCompute IsNot Nothing AndAlso value_NeedCompute.ToString().StartsWith("Base64Code_NeedCompute") Then
                        Dim tVal As Integer = fld_Code.Rng.r1
                        Dim tCol As Integer = fld_Code.Rng.c1
                        value_NeedCompute = ""

                        Using data0 As IESRecordset = CaseDatabase.ExecQuery(String.Format(sql, IIf(fld_Code.BaseType = CESEnum_BaseType.ESPic, "case_pic", "case_link"), fldIdx_SheetFld, tVal, tCol), params, Nothing)
                            If Not data0.eof Then
                                value_NeedCompute = PubFunc.File2Base64(data0.fieldsText("path", ""))
                                isComputeVal = True
                            End If
                        End Using
                    End If

                    ' Any other value is written to the local column as plain text, with Nothing
                    ' becoming "". The cell is reset to "Base64Code" only when a file was actually
                    ' encoded.
                    Dim updateSql As String = String.Format("update {0} set {1}=? where kk=?", table.LocalName, fld_Idx.LocalName)
                    args.Clear()
                    args.SetText(0, fld_Idx.LocalName, String.Format("{0}", value_NeedCompute), False, False, Nothing)
                    args.SetText(1, "kk", _caseKey, False, False, Nothing)
                    CaseDatabase.ExecSql(updateSql, args, Nothing, False, rowsAffected)
                    If isComputeVal Then CalcEngine.setRngVal_1("Base64Code", table.SheetId, fld_Idx.Rng.r1, fld_Idx.Rng.c1, CInt(fld_Idx.BaseType), False, False, False, False, False)

                ElseIf table.Style = CESEnum_TabStyle.ESTabLevel OrElse table.Style = CESEnum_TabStyle.ESTabList Then
                    ' LIKE 'Base64Code%' matches both the finished marker and the NeedCompute
                    ' marker, so every flagged row in the column is re-encoded.
                    Dim sqlCond As String = String.Format(" (F{0} like '{1}%') ", fldIdx, "Base64Code")
                    Dim r1, c1, r2, c2 As Integer

                    Dim setVal As String
                    Dim str As String = String.Format("select rn,F{0} from {1} where kk=? and ({2})", fldIdx, table.LocalName, sqlCond)
                    Using data As IESRecordset = CaseDatabase.ExecQuery(str, params, Nothing)
                        If data.eof Then
                            Continue For
                        End If

                        ' File paths for this attachment field are keyed as "SheetId-row-col". The
                        ' row keys built below must use the same format.
                        dictFile = dal.GetLocalFileInfo(_caseKey, fldIdx_SheetFld)

                        While Not data.eof
                            ' rn is the record's 1-based position along the repeating axis. For a
                            ' level table with rn 3 and code field row 10, r1 becomes 12. The
                            ' value cell is at the code field's column, and the marker cell is in
                            ' the same row at the attachment field's column.
                            If table.Style = CESEnum_TabStyle.ESTabLevel Then
                                '对表上的多张附件截图有影响。 因为 rn 是表上所有的值
                                '      c1 r1 是附件存放值的 位置
                                '      r2 c2 是附件图片存放的位置
                                r1 = data.fieldsInt("rn", 0) + fld_Code.Rng.r1 - 1
                                c1 = fld_Code.Rng.c1
                                r2 = r1
                                c2 = fld_Idx.Rng.c1

                            ElseIf table.Style = CESEnum_TabStyle.ESTabList Then

                                r1 = fld_Code.Rng.r1
                                c1 = data.fieldsInt("rn", 0) + fld_Code.Rng.c1 - 1
                                r2 = fld_Idx.Rng.r1
                                c2 = c1
                            End If

                            ' When no file is found for the position, the column and the marker
                            ' cell are both cleared to "".
                            setVal = ""

                            Dim keyVal As String = String.Format("{0}-{1}-{2}", table.SheetId, r1, c1)

                            If dictFile.ContainsKey(keyVal) Then
                                filePath = dictFile.Item(keyVal)
                                setVal = PubFunc.File2Base64(filePath)
                            End If

                            params.Clear()
                            params.SetText(0, "kk", _caseKey, False, False, Nothing)
                            params.SetInt(1, "rn", data.fieldsInt("rn", 0), False, Nothing)

                            args.Clear()

                            '设置相应的数据库
                            args.SetText(0, fld_Idx.LocalName, setVal, False, False, Nothing)

                            CaseDatabase.UpdateTable(table.LocalName, args, params, Nothing, Nothing, rowsAffected)

                            CalcEngine.setRngVal_1(IIf(setVal <> "", "Base64Code", ""), table.SheetId, r2, c2, CInt(fld_Idx.BaseType), False, False, False, False, False)
                            data.MoveNext()
                        End While
                    End Using
                End If

            Next
            ' Errors are reported through EchoError and not rethrown, so SaveTableRows still
            ' returns True after a failed conversion.
            If Not needTrans AndAlso CaseDatabase.inTrans Then CaseDatabase.CommitTrans() '提高效率

        Catch ex As Exception

            If Not needTrans AndAlso CaseDatabase.inTrans Then CaseDatabase.RollbackTrans()
            ErrorControl.EchoError(ex, -1, "ComputeFileBase64", AppInstance.ExcelAppHwnd)
        End Try

    End Sub

    '20130627
    '获取值
    Friend Function GetRangeValue(ByRef rng As CellRange, Optional firstOnly As Boolean = False, Optional flag As Boolean = False, Optional ByRef sourceName As String = "") As Object

        Dim v As Object
        ' The engine returns a 1-based two-dimensional array. With firstOnly set, only element
        ' (1,1) is returned as a scalar.
        v = CalcEngine.GetRngVal_(rng.sheetIdx, rng.r1, rng.c1, rng.r2, rng.c2, flag, sourceName, firstOnly)

        If firstOnly Then
            Return v(1, 1)
        Else
            ' A single-column request that comes back with more rows than asked for is trimmed.
            ' The first row count elements are copied into a 0-based (rows, 1) array.
            If rng.c1 = rng.c2 AndAlso (rng.r2 - rng.r1 + 1 < UBound(v)) Then
                Dim vCols(rng.r2 - rng.r1, 0) As Object
                '20130822 防止除去带入名后添加*到了值里面
                Array.Copy(v, vCols, rng.r2 - rng.r1 + 1)

                Return vCols
            ElseIf rng.c1 = rng.c2 AndAlso rng.r2 - rng.r1 + 1 = UBound(v) AndAlso v.length <> rng.r2 - rng.r1 + 1 Then
                If Not String.IsNullOrEmpty(sourceName) Then
                    Try
                        Dim sheetNo, c1, r1, r2 As Integer
                        '状态栏的地址设置数据源带入名的时候，特殊处理,或者附件的数据源带入名特殊处理
                        RangeParser.cdq(sourceName, sheetNo, c1, r1, r2, "")

                        Dim vCols(rng.r2 - rng.r1, 0) As Object

                        ' cx is the request's column relative to the source name's first column.
                        ' For example, a request at column 5 with a source starting at column 3
                        ' reads column 3 of v. If the source name fails to parse or the column is
                        ' out of range, the exception is swallowed and the untrimmed array is
                        ' returned.
                        Dim cx As Integer = rng.c1 - c1 + 1
                        For i As Integer = 1 To rng.r2 - rng.r1 + 1
                            '20090707 附件设置带入名时，第一行没有值,可能想显示编号，
                            '这时没有值的问题已经解决了，但实际上，根本不应该钻到这个地方
                            '只是为了修正没有值是第二行显示的是第一行的值的问题
                            vCols(i - 1, 0) = v(i, cx)
                        Next
                        Return vCols
                    Catch ex As Exception
                    End Try
                    Return v
                Else
                    Return v
                End If
            Else
                Return v
            End If
        End If
    End Function

    ''' <summary>
    ''' Number maps to Double and time maps to Date. Every other base type, including links, notes
    ''' and pictures, is bound as a string.
    ''' </summary>
    Private Function ToDataType(baseType As CESEnum_BaseType) As ESDataTypes
        If baseType = CESEnum_BaseType.ESNumber Then
            Return ESDataTypes.ESDTDouble
        ElseIf baseType = CESEnum_BaseType.ESTime Then
            Return ESDataTypes.ESDTDate
        Else
            Return ESDataTypes.ESDTString
        End If
    End Function

End Class
