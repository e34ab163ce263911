' Keeps attachment and picture data in the workbook in step with the case's database tables.
' UpdateFieldBindings finds fields with a picture-path binding and passes each relevant cell to
' ApplyFieldBinding. ApplyFieldBinding works out the file-derived values (name, extension, size,
' time, MD5 via ComputeContentHash), writes them into the bound property fields, and saves them
' through SavePropValues. SaveCaseFormat rewrites the stored cell formats for the case.
' SyncPictures uses CollectSignatures to mark picture records that are still present, clear the
' cells of those that vanished, and delete them. SplitLinkPath, ComputeRangeOffset and
' GetBoundValue turn paths and cell positions into file names, 1-based offsets and cell values.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports ObtaTor
Imports CLDBCommon

Partial Friend Class AttachmentManager
    Inherits BookBase

    ''' <summary>
    ''' 返回文件的MD5值
    ''' </summary>
    Public Function ComputeContentHash(ByVal filePath As String, Optional blZip As Boolean = False) As String
        ' An empty path gives an empty string rather than an exception; callers treat "" as "no
        ' hash".
        If String.IsNullOrEmpty(filePath) Then Return ""
        ' Static, so one MD5 instance is created on first use and reused by later calls on this
        ' object.
        Static md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()

        Dim bt() As Byte

        '文件改为非独占的方式
        '字节数为0时应返回空值
        If blZip Then
            ' In zip mode, only file entries are read, and their decompressed bytes are joined in
            ' enumeration order into one buffer. The hash therefore covers content, not the
            ' archive bytes.
            Dim z1 As New ICSharpCode.SharpZipLib.Zip.ZipFile(filePath)
            Dim bf As New MemoryStream
            For Each z2 As ICSharpCode.SharpZipLib.Zip.ZipEntry In z1
                If z2.IsFile Then
                    Dim t2() As Byte = New Byte(12040) {}
                    Dim z3 As System.IO.Stream = z1.GetInputStream(z2)
                    Dim t1 As Integer = z3.Read(t2, 0, t2.Length)
                    While t1 > 0
                        bf.Write(t2, 0, t1)
                        t1 = z3.Read(t2, 0, t2.Length)
                    End While
                    z3.Close()
                End If
            Next
            ' The buffer must be rewound after writing, or ComputeHash would read from the end and
            ' hash nothing.
            bf.Position = 0
            bt = md5.ComputeHash(bf)
            bf.Close()
            z1.Close()
        Else
            ' Opened read-only with FileShare.Read, so a file that another reader already has open
            ' can still be hashed.
            Using fopen As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' A zero-length plain file returns "" instead of the MD5 of no bytes.
                If fopen.Length = 0 Then
                    Return ""
                End If
                bt = md5.ComputeHash(fopen)
                fopen.Close()
            End Using
        End If

        ' Each byte becomes two lowercase hex digits, giving a 32-character string for the 16-byte
        ' MD5.
        Dim sb As New StringBuilder
        For Each b As Byte In bt
            sb.Append(b.ToString("x2"))
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' 填充文件属性的绑定信息
    ''' </summary>
    Public Sub UpdateFieldBindings(Optional tbName As String = "")
        ' Nothing is written back in view-only mode.
        If ViewOnly Then Exit Sub

        Dim objVal As String

        For ntbIdx As Integer = 1 To _tables.Count
            Dim tb As XlTable = _tables.Item(ntbIdx)
            For nfId As Integer = 1 To tb.FieldCount
                Dim fld As XlField = tb(nfId)

                ' A non-empty tbName restricts the pass to fields whose LocalName
                ' PubFunc.ItemExists finds in that comma-separated list.
                If Not String.IsNullOrEmpty(tbName) AndAlso Not PubFunc.ItemExists(fld.LocalName, tbName, ",") Then
                    Continue For
                End If

                If fld.PropBinds Is Nothing OrElse fld.PropBinds.Count = 0 Then
                    Continue For
                End If

                Dim sheetid As Integer = fld.Rng.sheetIdx
                Dim nFirstRow As Integer = fld.Rng.r1
                Dim nFirstCol As Integer = fld.Rng.c1

                For Each propbind As ESRtFldPropBind In fld.PropBinds
                    ' Only picture-path bindings start a pass. ApplyFieldBinding then handles
                    ' every binding of the field, not just this one.
                    If propbind.Type <> FldPropType.FilePicPath Then
                        Continue For
                    End If

                    ' Free tables read the single first cell. Vertical tables visit every row of
                    ' the field range, and horizontal tables every column. A filtered call
                    ' (non-empty tbName) lets ApplyFieldBinding clear picture cells.
                    If tb.Style = CESEnum_TabStyle.ES_FreeTab Then
                        objVal = AppState.XlOperator.getValue2(sheetid, nFirstRow, nFirstCol)
                        ApplyFieldBinding(fld, sheetid, nFirstRow, nFirstCol, objVal, "", Not String.IsNullOrEmpty(tbName))
                    ElseIf tb.Style = CESEnum_TabStyle.ES_VerticalTab Then
                        For r As Integer = fld.Rng.r1 To fld.Rng.r2
                            objVal = AppState.XlOperator.getValue2(sheetid, r, nFirstCol)
                            ApplyFieldBinding(fld, sheetid, r, nFirstCol, objVal, "", Not String.IsNullOrEmpty(tbName))
                        Next
                    ElseIf tb.Style = CESEnum_TabStyle.ES_HorizontalTab Then
                        For c As Integer = fld.Rng.c1 To fld.Rng.c2
                            objVal = AppState.XlOperator.getValue2(sheetid, nFirstRow, c)
                            ApplyFieldBinding(fld, sheetid, nFirstRow, c, objVal, "", Not String.IsNullOrEmpty(tbName))
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' 为文件属性绑定属性信息
    ''' </summary>
    ''' <param name="fld">附件字段对象</param>
    ''' <param name="sheetid">单元格所在工作表</param>
    ''' <param name="iRow">单元格行号</param>
    ''' <param name="iCol">单元格列号</param>
    ''' <param name="fn">附件完整路径</param>
    ''' <param name="fnInColumn">保存在excel里的文件名</param>
    Private Sub ApplyFieldBinding(fld As XlField, sheetid As Integer,
                                  iRow As Integer, iCol As Integer,
                                  fn As String, fnInColumn As String,
                                  Optional bind_fpcols As Boolean = True)
        ' For each property binding, a value is derived from fn. It is written into the first
        ' table field whose id is "F" plus BindRtfId, and collected through PutValInSet. All
        ' collected values are saved in one SavePropValues call for this single cell.
        If fld.PropBinds Is Nothing OrElse fld.PropBinds.Count = 0 Then
            Exit Sub
        End If

        Dim dicPropValInf As New Dictionary(Of String, String),
            dicPropVal As New Dictionary(Of String, String),
            tablename As String = ""
        Dim aptid As String = ""

        For Each propbind As ESRtFldPropBind In fld.PropBinds
            Dim newVal
            ' An empty fn sets every bound property to "", which clears the targets.
            If String.IsNullOrEmpty(fn) Then
                newVal = ""
            ElseIf propbind.Type = FldPropType.ESFile_SuffixAdv Then
                newVal = IO.Path.GetExtension(fn)
            ElseIf propbind.Type = FldPropType.FilePath Then
                '取文件名--带后缀
                newVal = IO.Path.GetFileName(fn)
                ' A leading "L<digits>_" prefix is stripped, unless it is the whole base name.
                ' Example: "L12_report.pdf" becomes "report.pdf" and then "report", but "L12_.pdf"
                ' keeps "L12_".
                If Not Regex.IsMatch(IO.Path.GetFileNameWithoutExtension(newVal), "^L\d+_$") Then
                    newVal = Regex.Replace(newVal, "^L\d+_", "")
                End If
                ' When fnInColumn is given and differs from the file name, its name without
                ' extension is used instead.
                newVal = IIf(String.IsNullOrEmpty(fnInColumn) OrElse fnInColumn = newVal, IO.Path.GetFileNameWithoutExtension(newVal), IO.Path.GetFileNameWithoutExtension(fnInColumn))
            ElseIf propbind.Type = FldPropType.ESFile_Length Then
                Dim f As New FileInfo(fn)
                newVal = f.Length
            ElseIf propbind.Type = FldPropType.ESFile_Time Then
                Dim f As New FileInfo(fn)
                newVal = f.LastWriteTime
            ElseIf propbind.Type = FldPropType.FileMd5 Then
                ' Multi-value fields hash the content of a zip archive, single ones the plain
                ' file.
                newVal = Me.ComputeContentHash(fn, fld.IsMulti)
            ElseIf propbind.Type = FldPropType.FileCode64 Then
                ' Not computed here; the target receives this fixed marker text.
                newVal = "Base64Code_NeedCompute"
            ElseIf propbind.Type = FldPropType.FilePicPath Then
                newVal = fn
            End If

            '只考察绑定在附件字段上的属性字段是否存在，如果存在，先同步到属性字段上，再处理主字段。
            For nTbIdx As Integer = 1 To _tables.Count
                Dim tb As XlTable = _tables.Item(nTbIdx)
                Dim fp As XlField = tb("F" & propbind.BindRtfId)
                If fp Is Nothing Then Continue For

                Dim fpSheetId As Integer = fp.sheetId
                ' The target cell follows the source row in vertical tables and the source column
                ' in horizontal ones. Otherwise it is the property field's first cell.
                Dim fpRow As Integer = IIf(tb.Style = CESEnum_TabStyle.ES_VerticalTab, iRow, fp.Rng.r1)
                Dim fpCol As Integer = IIf(tb.Style = CESEnum_TabStyle.ES_HorizontalTab, iCol, fp.Rng.c1)
                Dim oldVal = AppState.XlOperator.getValue2(fpSheetId, fpRow, fpCol)

                ' A time cell can come back as an OLE Automation date number, so it is converted
                ' before the string comparison with the new DateTime.
                If propbind.Type = FldPropType.ESFile_Time AndAlso IsNumeric(oldVal) Then
                    oldVal = Date.FromOADate(oldVal)
                End If

                ' An unchanged value ends the search for this binding. Nothing is written or
                ' collected.
                If oldVal IsNot Nothing AndAlso CStr(oldVal) = CStr(newVal) Then Exit For

                If propbind.Type = FldPropType.FilePicPath Then
                    If Not String.IsNullOrEmpty(newVal) Then
                        ' A picture is fetched only into an empty target. The URL is downloaded
                        ' into the case work directory as a .png, then imported into the cell.
                        ' When the target already holds something, no write happens here.
                        If oldVal Is Nothing OrElse CStr(oldVal) = "" Then '如果目标单元格是空值，先下载再导入
                            Try
                                CMControl.BeginShowMsg(ResourceText.Load("R32507", "正在下载..."))
                                newVal = ESHttpHelper.DownloadFile(CStr(newVal), DBHelper.GetKKWkDir(AppState.ConnState, CaseKey), ".png")
                            Catch ex As Exception
                                CMControl.EndShowMsg()
                                ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, ResourceText.Format(ResourceText.Load("R28642", "从下载地址 @ 下载文件失败。"), New Object() {newVal}) & ex.Message, "", True, False)
                            Finally
                                CMControl.EndShowMsg()
                            End Try
                            ' newVal now holds the local file path. The import runs only if that
                            ' file exists.
                            If Not String.IsNullOrEmpty(newVal) AndAlso File.Exists(CStr(newVal)) Then
                                Me.ImportFile(CStr(newVal), fpSheetId, fpRow, fpCol, fp.FileSizeLimit, fp.AutoCompress, False, "")
                            End If
                        End If
                    Else
                        '图片非空-》空
                        If oldVal IsNot Nothing AndAlso CStr(oldVal) <> "" Then
                            ' A picture is deleted only when bind_fpcols is True. Otherwise the
                            ' loop exits before PutValInSet, so nothing is recorded for it.
                            If Not bind_fpcols Then
                                Exit For
                            Else
                                DeletePicture(CStr(oldVal), fpSheetId, fpRow, fpCol, False)
                                AppState.XlOperator.setValue2(fpSheetId, fpRow, fpCol, newVal)
                            End If
                        End If
                    End If
                Else
                    AppState.XlOperator.setValue2(fpSheetId, fpRow, fpCol, newVal)
                End If
                Call PutValInSet(tb.LocalName, fp, dicPropVal, tablename, dicPropValInf, aptid, "")
                Exit For
            Next
        Next

        ' The save is anchored to the single source cell of the attachment field.
        Dim rng As New CellRange
        With rng
            .sheetIdx = sheetid
            .r1 = iRow
            .r2 = iRow
            .c1 = iCol
            .c2 = iCol
        End With

        Call SavePropValues(dicPropVal, tablename, dicPropValInf, aptid, True, rng, True)
    End Sub

    Friend Function SaveCaseFormat() As Boolean
        ' When AutoSaveFlag is off, there is nothing to store and the call reports success.
        If Not AutoSaveFlag Then Return True '没有添加单元格,无须更新srvr中的格式记录

        Dim rs As Object
        Dim asText() As String = Nothing
        Dim cp As New cESParams
        Dim xlfld As XlField
        Dim tb As XlTable

        Try
            '先将case_format表中的格式记录清空
            Dim cpCon As New cESParams
            cpCon.SetText(0, "kk", _caseKey, False, False, Nothing)
            ' All format rows of this case are removed first, so the insert below is a full
            ' rewrite.
            CaseDatabase.DeleteTable("case_format", cpCon, Nothing, Nothing, Nothing)
            ' _fieldIdList is a comma-separated list of field ids. Ids with no matching field are
            ' skipped.
            asText = Split(_fieldIdList, ",")
            For i As Integer = 0 To UBound(asText)
                xlfld = _tables.GetFld(CInt(asText(i)))
                If xlfld Is Nothing Then Continue For

                tb = xlfld.Parent

                Dim cnt As Integer = 0
                rs = New Object(2, 0) {}
                ' getFont fills rs with cnt columns, starting at column 1: row 0 holds the row
                ' number, row 1 the column, and row 2 the format data.
                CalcEngine.getFont(tb.Style, tb.SheetId, xlfld.Rng.r1, xlfld.Rng.r2, xlfld.Rng.c1, xlfld.Rng.c2, rs, cnt)
                For j As Integer = 0 To cnt - 1
                    cp.SetText(0, "kk", _caseKey, False, False, Nothing)
                    cp.SetInt(1, "r", CInt(rs(0, j + 1)), False, Nothing)
                    cp.SetInt(2, "c", CInt(rs(1, j + 1)), False, Nothing)
                    cp.SetInt(3, "sh", tb.SheetId, False, Nothing)
                    cp.SetInt(4, "rtfId", xlfld.fldId, False, Nothing)
                    cp.SetText(5, "data", CStr(rs(2, j + 1)), False, False, Nothing)
                Next
            Next

            If cp.count > 0 Then
                CaseDatabase.InsertTable("case_format", cp, Nothing, Nothing, Nothing)
            End If
            ' On an exception the error is reported and the function falls through, returning its
            ' default False.
            Return True
        Catch ex As Exception
            ErrorReporter.SetError(ex, -1)
        Finally
            tb = Nothing
            xlfld = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps each non-empty signature cell value to its (row, column). Only the first cell of each
    ''' signature field in free tables is read. A repeated value keeps the first position found.
    ''' </summary>
    Public Function CollectSignatures() As Dictionary(Of String, Tuple(Of Integer, Integer))
        Dim dict As New Dictionary(Of String, Tuple(Of Integer, Integer))
        Dim val As String
        Dim c As Integer, r As Integer, shtIdx As Integer

        For Each xltb As XlTable In _tables
            If xltb.Style <> CESEnum_TabStyle.ES_FreeTab Then Continue For

            For fId As Integer = 1 To xltb.FieldNum
                shtIdx = xltb.SheetId
                With xltb(fId)
                    If .isSignature Then
                        shtIdx = .sheetId
                        r = .Rng.r1
                        c = .Rng.c1

                        val = AppState.XlOperator.getValue2(shtIdx, r, c)
                        If Not String.IsNullOrEmpty(val) Then
                            If Not dict.ContainsKey(val) Then
                                dict.Add(val, New Tuple(Of Integer, Integer)(r, c))
                            End If
                        End If
                    End If
                End With
            Next
        Next

        Return dict
    End Function

    Friend Function SyncPictures() As Boolean
        ' When PendingRefresh is off, there is nothing to synchronise and the call reports
        ' success.
        If Not PendingRefresh Then Return True '没有签章的改变,无须更新srvr中的签章记录

        Dim rs(3, 0) As Object '记录每个kk工作单中所有签章信息
        Dim nrow As Integer

        Try
            '先将case_pic表中的图片记录状态都置为0，即都设为无效
            Dim cp0 As New cESParams
            cp0.SetText(0, "kk", _caseKey, False, False, Nothing)
            ' Mark-and-sweep: every picture row of the case is marked invalid (state 0). Rows
            ' still found in the sheet are then marked valid, so only vanished pictures keep state
            ' 0.
            CaseDatabase.ExecSql("update case_pic set state=0 where kk=? ", cp0, Nothing, False, Nothing)

            '收集图片名称，行号，列号
            CalcEngine.GetPics(rs, nrow, CollectSignatures())

            '再更新图片新的行号和列号，查到的都赋值为1，即有效
            Dim cp As New cESParams
            ' The stored r and c are matched as well as sheet and name. A picture that moved no
            ' longer matches its old row.
            Dim sql As String = "update case_pic set state=1,r=?,c=? where kk=? and sh=? and name=? and r = ? and c = ?"

            ' rs rows 0 to 3 hold sheet, name, row and column for each of the nrow pictures that
            ' GetPics found.
            For i As Integer = 0 To nrow - 1
                cp.SetInt(0, "r", CInt(rs(2, i)), False, Nothing)
                cp.SetInt(1, "c", CInt(rs(3, i)), False, Nothing)
                cp.SetText(2, "kk", _caseKey, False, False, Nothing)
                cp.SetInt(3, "sh", CInt(rs(0, i)), False, Nothing)
                cp.SetText(4, "name", CStr(rs(1, i)), False, False, Nothing)
                cp.SetInt(5, "r", CInt(rs(2, i)), False, Nothing)
                cp.SetInt(6, "c", CInt(rs(3, i)), False, Nothing)
            Next
            CaseDatabase.ExecSql(sql, cp, Nothing, False, Nothing)

            sql = "select p.name,p.rtfId,rf.rttid,p.r,p.c,p.sh from case_pic p,es_v_rtfs rf " & _
                    "where p.state=0 and p.kk=? and p.rtfId=rf.rtfId order by rf.rttid,p.rtfId"

            Dim rsPic As IESRecordset = CaseDatabase.ExecQuery(sql, cp0, Nothing)
            Using rsPic
                Do While Not rsPic.eof
                    ' Only rows with a non-zero sheet, row and column have a real cell to clear.
                    If rsPic.fields(5, 0) <> 0 And rsPic.fields(3, 0) <> 0 _
                        And rsPic.fields(4, 0) <> 0 Then
                        '清除原图片位置的内容
                        CalcEngine.ClearRngVal(CInt(rsPic.fields(5)), CInt(rsPic.fields(3)), CInt(rsPic.fields(3)), CInt(rsPic.fields(4)), CInt(rsPic.fields(4)), False, False, True, "", False, False, True)
                    End If
                    rsPic.MoveNext()
                Loop
            End Using

            ' Vanished records are deleted. The rest go back to state 0, so the next sync starts
            ' from the same baseline.
            CaseDatabase.ExecSql("delete from case_pic where state=0 and kk=? ", cp0, Nothing, False, Nothing)
            CaseDatabase.ExecSql("update case_pic set state=0 where kk=? ", cp0, Nothing, False, Nothing)

            Return True

        Catch ex As Exception
            ' An exception is reported and the function returns its default False.
            ErrorReporter.SetError(ex, -1)
        Finally
        End Try
    End Function

    Private Sub SplitLinkPath(ByRef fp As String, Optional ByRef zipName As String = "", Optional ByRef fName As String = "")
        '获取文件名和扩展名

        If String.IsNullOrEmpty(fp) Then Exit Sub
        '20766 支持URL导入，不再校验导入的文件名
        If InStr(LCase(fp), "http:") > 0 Or InStr(LCase(fp), "https:") > 0 Or InStr(LCase(fp), "ftp:") > 0 Or InStr(LCase(fp), "mailto:") > 0 Then
            ' Links are kept whole as the file name, and fp is left untouched.
            fName = fp
            zipName = "@URL"
            Exit Sub
        End If
        '确定文件名
        Dim pos, posSlash, posPoint As Integer
        ' posPoint holds the last backslash and posSlash the last forward slash. A backslash takes
        ' precedence when both exist, and s remembers which separator was used.
        posPoint = InStrRev(fp, "\")
        posSlash = InStrRev(fp, "/")
        Dim s As String = "" '分隔符
        fName = ""
        If posPoint = 0 And posSlash = 0 Then
            fName = fp
        Else
            If posPoint <> 0 Then
                fName = Mid(fp, posPoint + 1)
                s = "\"
            ElseIf posSlash <> 0 Then
                fName = Mid(fp, posSlash + 1)
                s = "/"
            Else
                fName = Mid(fp, posPoint + 1)
                s = "\"
            End If
        End If

        Dim strWk As String = DBHelper.GetKKWkDir(AppState.ConnState, "")
        ' Each "..<sep>" moves the work directory up one level and cuts fp just after that marker.
        ' Example: work dir W\a\b and fp "..\x\f.txt" give W\a\x\f.txt.
        Dim pos3 As Integer = InStr(1, fp, ".." & s, vbBinaryCompare)
        If pos3 > 0 Then
            Do While pos3 > 0
                pos = InStrRev(strWk, "\")
                If pos > 0 Then
                    strWk = Mid(strWk, 1, pos - 1)
                End If
                fp = Mid(fp, pos3 + 3)
                pos3 = InStr(1, fp, ".." & s, vbBinaryCompare)
            Loop
            fp = strWk & "\" & Replace(fp, s, "\")
        ElseIf s = "" Then '单独文件，则补上工作目录
            ' A bare file name is taken to be in the work directory. A path with separators but no
            ' ".." is left as it is.
            fp = strWk & "\" & fp
        End If

        ' The extension is taken from the last dot, e.g. "f.tar.gz" gives ".gz". A name without a
        ' dot gives "".
        If InStrRev(fName, ".") > 0 Then
            zipName = Mid(fName, InStrRev(fName, "."))
        Else
            zipName = ""
        End If
    End Sub

    ''' <summary>
    ''' Gives the 1-based position of (r, c) inside the field range. Free tables give oldPos 1.
    ''' Vertical tables give the row offset, e.g. r 7 with r1 5 gives 3, and horizontal tables the
    ''' column offset. Cross tables give the row in oldPos and the column in newPos. Any other style
    ''' leaves both at 0.
    ''' </summary>
    Private Sub ComputeRangeOffset(ByRef fld As XlField, fmt As CESEnum_TabStyle, r As Integer, c As Integer, ByRef oldPos As Integer, ByRef newPos As Integer)
        oldPos = 0
        newPos = 0
        If fmt = CESEnum_TabStyle.ES_FreeTab Then
            oldPos = 1
        ElseIf fmt = CESEnum_TabStyle.ES_VerticalTab Then
            oldPos = r - fld.Rng.r1 + 1
        ElseIf fmt = CESEnum_TabStyle.ES_HorizontalTab Then
            oldPos = c - fld.Rng.c1 + 1
        ElseIf fmt = CESEnum_TabStyle.ES_CrossTab Then
            oldPos = r - fld.Rng.r1 + 1
            newPos = c - fld.Rng.c1 + 1
        End If
    End Sub

    ''' <summary>
    ''' Free tables return the value of the whole field range. Other styles read one cell: vertical
    ''' tables use row r in the field's first column, horizontal tables use column c in its first
    ''' row, and cross tables use (r, c) exactly.
    ''' </summary>
    Friend Function GetBoundValue(ByRef fld As XlField, fmt As CESEnum_TabStyle, r As Integer, c As Integer)
        Dim val
        If fmt = CESEnum_TabStyle.ES_FreeTab Then
            val = GetRangeValue(fld.Rng, True, False, "")
        Else '其他格式都考虑r，c的取法

            Dim newRng As New CellRange
            Dim r1, c1 As Integer
            r1 = r
            c1 = c
            If fmt = CESEnum_TabStyle.ES_VerticalTab Then
                c1 = fld.Rng.c1
            ElseIf fmt = CESEnum_TabStyle.ES_HorizontalTab Then
                r1 = fld.Rng.r1
            ElseIf fmt = CESEnum_TabStyle.ES_CrossTab Then
                '默认就是给的单元格位置
            End If
            ' The cell is always taken from the field's own sheet, whatever sheet the caller is
            ' working on.
            newRng.SetRng(r1, c1, r1, c1, fld.Rng.sheetIdx)
            val = GetRangeValue(newRng, True, False, "")
        End If
        Return val
    End Function
End Class
