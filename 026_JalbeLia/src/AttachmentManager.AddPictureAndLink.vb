' Attaches picture and link files to cells of the spreadsheet form, records each attachment as a
' row in the case database (case_pic or case_link), and turns stored attachments back into local
' file paths. addBarcode2D splits a "|"-joined file list and sends each file to addPic or addLink,
' placing them in successive rows or columns of a horizontal or vertical table and inserting cells
' when the table may grow. For picture fields whose barcode standard asks for it, addPic first
' calls decodeBarcode, which writes the decoded text segments into the bound fields. It then
' replaces any earlier picture in the cell and runs symbol recognition, initial generation, file
' watching and field binding. The writing methods unprotect the workbook, and addPic and addLink
' also disable events; each restores only what it changed, on the error path as well.
' getLocalFilePath and getLinkPath read a cell's stored row and, when no path is stored, download
' the file by its number.
Option Strict Off
Option Explicit On

Imports System.IO

Imports CLDBCommon
Imports ObtaTor

Partial Friend Class AttachmentManager
    Inherits BookBase

#Region "barcode 2D"

    ''' <summary>
    ''' Splits the decoded text on the SplitChars of the field's first standard and writes segment l
    ''' into the cell of the l-th bound field. Bound fields beyond the segment count are blanked, so
    ''' no stale value stays behind. Example: decoded "A;B" with SplitChars ";" and three bindings
    ''' writes A, then B, then "". When str is not empty it is used as the decoded text and the
    ''' image is not read. dicSymbol, kCode, dicSymbolPos and kCodePos are passed ByRef so that the
    ''' symbol results of every bound field reach the caller.
    ''' </summary>
    Private Function decodeBarcode(ByVal fileName As String, ByVal i As Integer, ByVal j As Integer, ByRef fld As XlField, _
                                   Optional ByRef dicBarCode As Dictionary(Of String, ESStd2dBarCode) = Nothing, _
                                   Optional ByRef dicSymbol As Dictionary(Of String, String) = Nothing, _
                                   Optional ByRef kCode As String = "", _
                                   Optional ByRef dicSymbolPos As Dictionary(Of String, String) = Nothing, _
                                   Optional ByRef kCodePos As String = "", _
                                   Optional ByVal str As String = "") As Boolean
        ' Below feature level 2, decoding is skipped and reported as success, so callers carry on
        ' as if it had worked.
        If AppState.ConnState.loginInfo.feature < 2 Then
            decodeBarcode = True
            Exit Function
        End If


        Dim b1 As Boolean = False

        Try

            ' Keeps whether this call did the unprotecting, so that Finally re-protects only in
            ' that case.
            b1 = UnprotectWorkbook(False)

            Dim v As String
            If Len(str) > 0 Then
                v = str
            Else
                Dim h As New Global.EsBarcode.BarcodeHelper
                v = h.DecodeFile(fileName)

            End If

            ' Empty decoded text means nothing was recognized. Finally still runs on this Exit
            ' Function, so protection is restored.
            If Len(v) = 0 Then
                decodeBarcode = False
                Exit Function
            End If

            Dim dBarcode As ESStd2dBarCode
            dBarcode = GetBarCode(fld.m_oFldStdList.Item(0).StdId, dicBarCode)
            Dim vs() As String
            vs = Split(v, dBarcode.SplitChars)
            Dim mul2dBarcodeCount As Integer
            mul2dBarcodeCount = fld.m_oFldIdBinds.Count

            Dim recognized2dBarcodeCount As Integer
            ' Segment count is UBound + 1; for example "x,y,z" split on "," gives 3.
            recognized2dBarcodeCount = UBound(vs) + 1
            ' A field with no bindings has nowhere to put the decoded values, so it counts as a
            ' failure.
            If mul2dBarcodeCount = 0 Then
                decodeBarcode = False
                Exit Function
            End If
            For l As Integer = 0 To mul2dBarcodeCount - 1

                ' A binding whose field cannot be found is skipped, and its segment l is dropped
                ' rather than moved on to the next field.
                Dim fd As XlField = _tables.GetFld(fld.m_oFldIdBinds.Item(l).BindRtfId)
                If fd Is Nothing Then Continue For

                Dim t As XlTable = fd.Parent
                Dim r1 As Integer, c1 As Integer
                ' Picks the target cell. Common tables use the bound field's own cell. Horizontal
                ' tables use the picture's row i with the field's column, and vertical tables use
                ' the field's row with the picture's column j. Other styles follow headMark: 1
                ' acts as horizontal, 2 as vertical, and any other value aborts with False, while
                ' fields already written keep their new values.
                If t.Style = CESEnum_TabStyle.ESS_COMMON Then
                    r1 = fd.Rng.r1
                    c1 = fd.Rng.c1
                ElseIf t.Style = CESEnum_TabStyle.ESS_TABHORZ Then
                    r1 = i
                    c1 = fd.Rng.c1
                ElseIf t.Style = CESEnum_TabStyle.ESS_TABVERT Then
                    r1 = fd.Rng.r1
                    c1 = j

                Else
                    If fd.headMark = 1 Then

                        r1 = i
                        c1 = fd.Rng.c1
                    ElseIf fd.headMark = 2 Then
                        r1 = fd.Rng.r1
                        c1 = j
                    Else
                        decodeBarcode = False
                        Exit Function
                    End If

                End If

                ' When l + 1 exceeds the segment count there are fewer segments than bindings, so
                ' the cell is cleared.
                If l + 1 > recognized2dBarcodeCount Then
                    CalcEngine.setRngVal_1("", fd.sheetId, r1, c1, fd.BaseType, False, False, False, False, False)
                Else
                    CalcEngine.setRngVal_1(vs(l), fd.sheetId, r1, c1, fd.BaseType, False, False, False, False, False)
                End If

                ' Runs once per bound field and adds to the dictionaries and codes that addPic
                ' later passes to generateWhenInitial.
                recogniteSymbol(t.LocalName, fd, dicSymbol, kCode, dicSymbolPos, kCodePos, "")

            Next

            decodeBarcode = True
            Exit Function


        Catch ex As Exception
            ' The error is reported; execution goes through Finally to the closing False.
            ErrorControl.EchoError(-1, ex.Message, "decodeBarcode", True, 0)

        Finally
            If b1 Then
                ProtectWorkbook(0)

            End If


        End Try

        ' Reached only after an exception, because every normal path leaves through an Exit
        ' Function.
        decodeBarcode = False

    End Function
    ''' <summary>
    ''' True only for a 2D-barcode field whose first standard has use type BarcodeForHz; a field
    ''' with an empty standard list gives False.
    ''' </summary>
    Private Function decodeBarcodeForHz(ByRef fd As XlField) As Boolean
        If fd.is2dBarcode Then
            If fd.m_oFldStdList.Count > 0 AndAlso fd.m_oFldStdList.Item(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.BarcodeForHz Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' A single path, or any input when the active field is multi-valued, is passed whole to addPic
    ''' or addLink at the active cell (coordinates 0). Otherwise the paths are spread from the
    ''' active cell along the table.
    ''' </summary>
    Friend Sub addBarcode2D(ByVal fileName As String, ByVal picOrLink As CESEnum_PicOrLink, ByVal extTitle As String, ByVal avoidDuplicate As Boolean)
        Dim ts() As String = fileName.Split("|"c)
        Dim fCount As Integer
        fCount = ts.Length

        If fCount = 1 OrElse _activeField.IsMulti Then
            If picOrLink = CESEnum_PicOrLink.ESS_PIC Then
                addPic(fileName, 0, 0, 0, extTitle, avoidDuplicate)
            Else
                addLink(fileName, 0, 0, 0, extTitle)
            End If
        Else
            ' The active sheet, row and column are read once and serve as the base for every
            ' offset k below.
            Dim actSheetId, actRow, actCol As Integer
            actSheetId = CalcEngine.activeSheetId
            actRow = CalcEngine.activeRow
            actCol = CalcEngine.activeColumn

            Dim t As XlTable = ActiveTable
            ' Only horizontal and vertical tables can take several files; other styles return
            ' quietly and nothing is added.
            If t.Style <> CESEnum_TabStyle.ESS_TABHORZ AndAlso t.Style <> CESEnum_TabStyle.ESS_TABVERT Then Exit Sub
            Dim r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer
            r1 = t.Rng.r1
            r2 = t.Rng.r2
            c1 = t.Rng.c1
            c2 = t.Rng.c2

            ' Counts the cells from the active position to the table's end. Example: a horizontal
            ' table on rows 5 to 9 with active row 7 gives 3.
            Dim actualCount As Integer
            If t.Style = CESEnum_TabStyle.ESS_TABHORZ Then
                actualCount = r2 - actRow + 1
            ElseIf t.Style = CESEnum_TabStyle.ESS_TABVERT Then
                actualCount = c2 - actCol + 1
            End If

            ' With more files than cells, an extendable table gets the missing count inserted at
            ' the active row or column (5 files and 3 cells inserts 2). Without extension, the
            ' loop stops at actualCount and the extra files are not added.
            If actualCount < fCount Then

                If t.ExtDownward OrElse t.ExtRightward Then
                    InsertRows(t.Style, actSheetId, IIf(t.Style = CESEnum_TabStyle.ESS_TABHORZ, actRow, actCol), fCount - actualCount, t, 0, False, False, False, False, True)

                    actualCount = fCount
                End If


            End If

            For k As Integer = 0 To ts.Length - 1
                If k >= actualCount Then Exit For

                ' Horizontal tables put file k at row actRow + k in the same column, and vertical
                ' tables at column actCol + k in the same row. Example: actRow 7 and k 2 gives row
                ' 9.
                If picOrLink = CESEnum_PicOrLink.ESS_PIC Then
                    addPic(ts(k), actSheetId, IIf(t.Style = CESEnum_TabStyle.ESS_TABHORZ, actRow + k, actRow), IIf(t.Style = CESEnum_TabStyle.ESS_TABHORZ, actCol, actCol + k), extTitle, avoidDuplicate)
                Else
                    addLink(ts(k), actSheetId, IIf(t.Style = CESEnum_TabStyle.ESS_TABHORZ, actRow + k, actRow), IIf(t.Style = CESEnum_TabStyle.ESS_TABHORZ, actCol, actCol + k), extTitle)
                End If


            Next

        End If

    End Sub

    ''' <summary>
    ''' i, j and k are sheet, row and column; if any of them is 0, the active cell and active field
    ''' are used. If the file-limit check fails with error 55604 and avoidDuplicate is set, a
    ''' compressed copy is written into the session's work folder and used instead. Any other limit
    ''' failure is raised and reported.
    ''' </summary>
    Friend Sub addPic(ByVal picFileName As String, _
                      Optional ByVal i As Integer = 0, _
                      Optional ByVal j As Integer = 0, _
                      Optional ByVal k As Integer = 0, _
                      Optional ByVal extTitle As String = "", _
                      Optional ByVal avoidDuplicate As Boolean = False, _
                      Optional ByVal replacePic As Boolean = False, _
                      Optional ByVal picTitle As String = "")
        Dim compressFileName As String
        Dim eventsDisabled As Boolean
        Dim unprotected As Boolean
        Dim sheetId, r, c As Integer
        Dim w, h As Integer
        Dim rowId As String = ""
        Dim retNo As String = ""
        Dim fd As XlField = Nothing
        ' Every error jumps to L2, which reports it and resumes at L1 for the restore steps.
        On Error GoTo L2
        If Not AppState.Home.CheckFileLimit(picFileName, "pic", extTitle) Then
            If AppState.Home.ErrNumber = 55604 AndAlso avoidDuplicate Then
                compressFileName = AppState.ConnState.loginInfo.workDir & "\" & AppState.ConnState.loginInfo.sesId & "\" & Path.GetFileName(picFileName)
                If Not PubFunc.CompressImage(picFileName, compressFileName, extTitle, 1080) Then
                    Err.Raise(AppState.Home.ErrNumber, , AppState.Home.ErrDescription)
                End If
                picFileName = compressFileName
            Else
                Err.Raise(AppState.Home.ErrNumber, , AppState.Home.ErrDescription)
            End If

        End If
        ' Both calls return whether they changed the state, and L1 undoes only those changes.
        eventsDisabled = DisableEvents()
        unprotected = UnprotectWorkbook(False)

        If i = 0 Or j = 0 Or k = 0 Then
            sheetId = CalcEngine.activeSheetId
            r = CalcEngine.activeRow
            c = CalcEngine.activeColumn
            fd = _activeField
        Else
            ' extTabRng resolves the field at the given cell into fd; if it cannot, the method
            ' stops without adding anything.
            If Not extTabRng(i, j, k, j, k, fd) Then
                GoTo L1
            End If
            sheetId = i
            r = j
            c = k

        End If


        ' Only picture fields take a picture; anything else ends quietly.
        If fd Is Nothing Then
            GoTo L1

        ElseIf fd.BaseType <> CESEnum_BaseType.ESS_PIC Then
            GoTo L1
        End If
        Dim oldPicture As Object
        Dim dicSymbol As New Dictionary(Of String, String)
        Dim kCode As String = ""
        Dim kCodePos As String = ""
        Dim dicSymbolPos As New Dictionary(Of String, String)
        ' Barcode decoding runs before the old picture is removed, so a failed decode leaves the
        ' cell's existing picture in place.
        If decodeBarcodeForHz(fd) Then
            If Not decodeBarcode(picFileName, r, c, fd, , dicSymbol, kCode, dicSymbolPos, kCodePos) Then GoTo L1
        End If
        ' The cell value holds the current picture's identifier. A non-empty value is deleted from
        ' the sheet, and the database row for this case, sheet, row and column is deleted as well.
        oldPicture = CalcEngine.GetCellVal(sheetId, r, c)
        If CStr(oldPicture) <> "" Then
            CalcEngine.deletePic(CStr(oldPicture), 0, 0, 0, False)
        End If
        Dim sql As String
        sql = "delete from case_pic where kk=? and r = ? and c = ? and sh=?"
        Dim p As New cESParams()
        p.SetText(0, "kk", _caseKey)
        p.SetInt(1, "r", r)
        p.SetInt(2, "c", c)
        p.SetInt(3, "sh", sheetId)
        CaseDatabase.ExecSql(sql, p)

        Dim isBarCode As Boolean
        isBarCode = False
        ' A barcode-standard field is flagged to AddPicture, together with the field's 2D barcode
        ' type.
        If fd.StdType = CESEnum_StdType.barcode Then
            isBarCode = True
        End If

        ' AddPicture returns the new picture's name in retNo and its size in w and h; these are
        ' stored below.
        If CalcEngine.AddPicture(sheetId, r, c, picFileName, retNo, True, isBarCode, fd.fld2dBarcodeType, True, w, h, replacePic, picTitle) Then
            ' In barcode mode, each added picture name is appended to the comma-separated
            ' _pendingFormula list.
            If _barcodeMode Then
                PubFunc.AppItemToList(retNo, _pendingFormula, ",", False)

            End If


            ' The new row stores the name from AddPicture and the file extension including its dot
            ' (for "C:\a\b.png" the type is ".png"). It also stores the path, field id, position
            ' and size, with an empty number and state 0.
            If rowId = "" Then
                Dim pInsert As New cESParams
                pInsert.SetText(0, "kk", _caseKey)
                pInsert.SetText(1, "no", "")
                pInsert.SetInt(2, "state", 0)
                pInsert.SetText(3, "name", retNo)
                pInsert.SetText(4, "type", Microsoft.VisualBasic.Mid(picFileName, InStrRev(picFileName, ".")))
                pInsert.SetText(5, "path", picFileName)
                pInsert.SetInt(6, "rtfId", fd.fldId)
                pInsert.SetInt(7, "sh", sheetId)
                pInsert.SetInt(8, "r", r)
                pInsert.SetInt(9, "c", c)
                pInsert.SetInt(10, "w", w)
                pInsert.SetInt(11, "h", h)

                CaseDatabase.InsertTable("case_pic", pInsert)
            Else
                ' The update resets the thumbnail and storage-location columns to empty or zero,
                ' so the row describes only the new local file.
                sql = "update case_pic set name=?,path=?,type=?,rtfId=?,sh=?,r=?,c=?,haveThumbnail=?,thumbnailName=?,thumbnailPath=?,w=?,h=? "
                sql += ",saveInto=?,NFSFolderId=?,RelaFolder=?,PhyFileName=?,folderPath=?,Ip=?,port=?,fromNo=? "
                sql += " where kk=? and rowId=?"
                Dim pUpdate As New cESParams
                pUpdate.SetText(0, "name", retNo)
                pUpdate.SetText(1, "path", picFileName)
                pUpdate.SetText(2, "type", Microsoft.VisualBasic.Mid(picFileName, InStrRev(picFileName, ".")))
                pUpdate.SetInt(3, "rtfId", fd.fldId)
                pUpdate.SetInt(4, "sh", sheetId)
                pUpdate.SetInt(5, "r", r)
                pUpdate.SetInt(6, "c", c)
                pUpdate.SetInt(7, "haveThumbnail", 0)
                pUpdate.SetText(8, "thumbnailName", "")
                pUpdate.SetText(9, "thumbnailPath", "")
                pUpdate.SetInt(10, "w", w)
                pUpdate.SetInt(11, "h", h)

                pUpdate.SetInt(12, "saveInto", 0)
                pUpdate.SetInt(13, "NFSFolderId", 0)
                pUpdate.SetText(14, "RelaFolder", "")
                pUpdate.SetText(15, "PhyFileName", "")
                pUpdate.SetText(16, "folderPath", "")
                pUpdate.SetText(17, "Ip", "")
                pUpdate.SetInt(18, "port", 0)
                pUpdate.SetText(19, "fromNo", "")

                pUpdate.SetText(20, "kk", _caseKey)
                pUpdate.SetText(21, "_ROWID_", rowId)

                CaseDatabase.ExecSql(sql, pUpdate)

            End If

        End If

        Dim t As XlTable = Nothing
        ' Looks up the table again as a common-style range to get t, whose LocalName symbol
        ' recognition needs; if the lookup fails, the follow-up steps are skipped.
        If Not extTabRng(fd.sheetId, r, c, r, c, fd, CESEnum_TabStyle.ESS_COMMON, t, False, False) Then
            GoTo L1
        End If



        Dim r1 As New CellRange
        ' Adds this field's symbols to those gathered during decoding; generateWhenInitial then
        ' uses the full set.
        recogniteSymbol(t.LocalName, fd, dicSymbol, kCode, dicSymbolPos, kCodePos, "")
        generateWhenInitial(dicSymbol, kCode, dicSymbolPos, kCodePos, True, r1, True)
        ' The file is watched for changes and its path is pushed to the field's bindings; both
        ' steps run even when AddPicture returned False.
        addScenePdf(fd, picFileName)
        ApplyFieldBinding(fd, sheetId, r, c, picFileName, "", True)

' Resume Next here keeps a failure during the restore steps from jumping back into L2.
L1:
        On Error Resume Next
        If eventsDisabled Then
            EnableEvents()
        End If
        If unprotected Then
            ProtectWorkbook(0)
        End If
        Exit Sub
L2:
        ' After the report, Resume L1 restores events and protection even if the picture was only
        ' partly added.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "add pic", True, False)
        Resume L1
    End Sub

    ''' <summary>
    ''' Reads the first row of case_pic or case_link that matches the case, field, row and column. A
    ''' stored path is returned as it is. If the path is empty, the file is fetched by its number
    ''' (fromNo, else no) into the case working folder, and the path returned for that number is
    ''' used. The result is "" when no row matches or nothing is returned for that number.
    ''' </summary>
    Friend Function getLocalFilePath(ByVal kk As String, ByVal rtfId As Integer, ByVal r As Integer, ByVal c As Integer, ByVal picOrLink As CESEnum_PicOrLink) As String
        Dim localPath As String = ""
        Dim tableName As String = IIf(picOrLink = CESEnum_PicOrLink.ESS_PIC, "case_pic", "case_link")
        Dim sql As String = "select no,path,fromNo from " & tableName & " where kk=? and rtfId=? and r = ? and c = ?"
        Dim p As New cESParams()
        p.SetText(0, "kk", kk)
        p.SetInt(1, "rtfId", rtfId)
        p.SetInt(2, "r", r)
        p.SetInt(3, "c", c)
        Dim rs As IESRecordset = CaseDatabase.ExecQuery(sql, p)
        Using rs
            If Not rs.eof Then
                localPath = rs.fields(1)
                If localPath = "" Then
                    Dim fileNo As String = rs.fields(2, "")
                    If String.IsNullOrEmpty(fileNo) Then
                        fileNo = rs.fields(0)
                    End If
                    Dim casePic As New ESCasePic()
                    casePic.Connect(AppState.ConnState, "", "")
                    If picOrLink = CESEnum_PicOrLink.ESS_PIC Then
                        Dim pics As Dictionary(Of String, String) = casePic.GetPicsToLocal(fileNo, DBHelper.GetKKWkDir(AppState.ConnState, ""), False)
                        If pics.ContainsKey(fileNo) Then
                            localPath = pics(fileNo)
                        End If
                    Else
                        Dim links As Dictionary(Of String, String) = casePic.GetLinksToLocal(fileNo, DBHelper.GetKKWkDir(AppState.ConnState, ""), Nothing)
                        If links.ContainsKey(fileNo) Then
                            localPath = links(fileNo)
                        End If
                    End If
                End If
            End If
        End Using
        getLocalFilePath = localPath
    End Function

    ''' <summary>
    ''' Resolves the link in the active cell of the active field for the current case. The result is
    ''' "" when there is no active field, no matching row, or an error.
    ''' </summary>
    Friend Function getLinkPath() As String
        Dim p As cESParams
        Dim isFromNo As Boolean
        getLinkPath = ""
        If _activeField Is Nothing Then
            Exit Function
        End If
        isFromNo = False
        On Error GoTo L1
        Dim sheetId As Integer = CalcEngine.activeSheetId
        Dim r As Integer = CalcEngine.activeRow
        Dim c As Integer = CalcEngine.activeColumn
        Dim rs As IESRecordset
        Dim fileNo As String, linkPath As String
        Dim sql As String = "select no,path,fromNo from case_link where kk=? and rtfId=? and r = ? and c = ?"
        p = New cESParams()
        p.SetText(0, "kk", _caseKey)
        p.SetInt(1, "rtfId", _activeField.fldId)
        p.SetInt(2, "r", r)
        p.SetInt(3, "c", c)
        rs = CaseDatabase.ExecQuery(sql, p)
        Using rs
            If Not rs.eof Then
                linkPath = rs.fields(1)
                If linkPath = "" Then
                    ' isFromNo tells linkToLocal whether the number came from fromNo or from the
                    ' row's own no.
                    fileNo = rs.fields(2, "")
                    If String.IsNullOrEmpty(fileNo) Then
                        fileNo = rs.fields(0)
                    Else
                        isFromNo = True
                    End If
                    ' The waiting indicator is closed in both L0 and L1, so it also goes away
                    ' after a failed download.
                    CesControl.ShowWaiting(ResourceText.GetText("32507", "正在下载..."), 0, True, 3000)
                    linkPath = AppState.SessionManager.linkToLocal(_caseKey, CaseId, fileNo, isFromNo)
                    ' A session-manager error is raised, so L1 reports it and the function returns
                    ' its initial "".
                    If AppState.SessionManager.ErrNumber <> 0 Then
                        Err.Raise(AppState.SessionManager.ErrNumber, , AppState.SessionManager.ErrDescription)
                    End If
                End If
            Else
                linkPath = ""
            End If
        End Using
        getLinkPath = linkPath
L0:
        On Error Resume Next
        rs = Nothing
        CesControl.EndWaiting()
        Exit Function
L1:
        CesControl.EndWaiting()
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "getLinkPath", True, False)
        Resume L0
    End Function

    ''' <summary>
    ''' Adds a link to a link field, following the same cell-resolution and insert-or-update pattern
    ''' as addPic. There is no compression fallback. Events and protection are changed only after
    ''' the field has been accepted, so early exits have nothing to restore.
    ''' </summary>
    Friend Sub addLink(ByVal linkPath As String, _
                       Optional ByVal i As Integer = 0, _
                       Optional ByVal j As Integer = 0, _
                       Optional ByVal k As Integer = 0, _
                       Optional ByVal extTitle As String = "", _
                       Optional ByVal s_LinkDisplay As String = "")
        Dim eventsDisabled As Boolean
        Dim unprotected As Boolean
        Dim sheetId, r, c As Integer
        Dim rs As IESRecordset
        Dim downLoadPath As String = ""
        Dim linkDisplay As String = ""
        Dim retNo As String = ""
        Dim s_LinkName As String = ""
        Dim fd As XlField = Nothing
        On Error GoTo L2
        If Not AppState.Home.CheckFileLimit(linkPath, "Link", extTitle) Then
            Err.Raise(AppState.Home.ErrNumber, , AppState.Home.ErrDescription)
        End If

        If i = 0 Or j = 0 Or k = 0 Then
            sheetId = CalcEngine.activeSheetId
            r = CalcEngine.activeRow
            c = CalcEngine.activeColumn
            fd = _activeField

        Else
            If Not extTabRng(i, j, k, j, k, fd) Then
                GoTo L1

            End If
            sheetId = i
            r = j
            c = k

        End If

        If fd Is Nothing Then
            GoTo L1

        ElseIf fd.BaseType <> CESEnum_BaseType.ESS_LINK Then
            GoTo L1
        End If


        eventsDisabled = DisableEvents()
        unprotected = UnprotectWorkbook(False)

        If Not String.IsNullOrEmpty(s_LinkDisplay) Then
            linkDisplay = s_LinkDisplay
        Else
            linkDisplay = linkPath
            ' The display defaults to the text after the last backslash. Example: "C:\docs\r.pdf"
            ' gives "r.pdf". A path with no backslash gives pos 0 and so the whole path, and a
            ' trailing backslash fails pos < Len and keeps the full path.
            Dim pos As Integer = InStrRev(linkPath, "\")
            If pos >= 0 And pos < Len(linkPath) Then
                linkDisplay = Microsoft.VisualBasic.Mid(linkPath, pos + 1)
            End If

        End If
        ' SplitLinkPath fills downLoadPath, which is stored in the type column, and s_LinkName,
        ' which is stored as both name and fileName.
        SplitLinkPath(linkPath, downLoadPath, s_LinkName)
        Dim sql As String
        ' The existing row's _ROWID_ decides between update and insert, so a field cell keeps one
        ' case_link row.
        sql = "select _ROWID_ from case_link where kk=? and rtfId=? and r = ? and c = ?"
        Dim p As New cESParams()
        p.SetText(0, "kk", _caseKey)
        p.SetInt(1, "rtfId", fd.fldId)
        p.SetInt(2, "r", r)
        p.SetInt(3, "c", c)
        rs = CaseDatabase.ExecQuery(sql, p)
        Using rs
            If Not rs.eof Then
                retNo = rs.fields(0)

            End If
        End Using
        If CalcEngine.AddLink(sheetId, r, c, linkPath, linkDisplay, False, False, 0, 0, CESEnum_SetPromptStyleType.PromptBtn) Then
            Dim t As XlTable = fd.Parent
            Dim row As Integer, col As Integer
            ' Offsets within the table come back in col and row; in barcode mode they are recorded
            ' as "fldId_col_row" in the comma-separated _linkIds list.
            ComputeRangeOffset(fd, t.Style, r, c, col, row)

            If _barcodeMode Then


                PubFunc.AppItemToList(fd.fldId & "_" & col & "_" & row, _linkIds, ",", False)
            End If

            If retNo = "" Then
                Dim pInsert As New cESParams
                pInsert.SetText(0, "kk", _caseKey)
                pInsert.SetText(1, "no", "")
                pInsert.SetInt(2, "state", 0)
                pInsert.SetText(3, "name", s_LinkName)
                pInsert.SetText(4, "type", downLoadPath)
                pInsert.SetText(5, "path", linkPath)
                pInsert.SetInt(6, "rtfId", fd.fldId)
                pInsert.SetInt(7, "sh", sheetId)
                pInsert.SetInt(8, "r", r)
                pInsert.SetInt(9, "c", c)
                pInsert.SetText(10, "display", linkDisplay)
                pInsert.SetText(11, "fileName", s_LinkName)

                CaseDatabase.InsertTable("case_link", pInsert)
            Else

                sql = "update case_link set name=?,path=?,type=?,rtfId=?,sh=?,r=?,c=?,display = ?,fileName = ? where kk=? and rowId=?"
                Dim pUpdate As New cESParams
                pUpdate.SetText(0, "name", s_LinkName)
                pUpdate.SetText(1, "path", linkPath)
                pUpdate.SetText(2, "type", downLoadPath)
                pUpdate.SetInt(3, "rtfId", fd.fldId)
                pUpdate.SetInt(4, "sh", sheetId)
                pUpdate.SetInt(5, "r", r)
                pUpdate.SetInt(6, "c", c)
                pUpdate.SetText(7, "display", linkDisplay)
                pUpdate.SetText(8, "fileName", s_LinkName)

                pUpdate.SetText(9, "kk", _caseKey)
                pUpdate.SetText(10, "_ROWID_", retNo)
                CaseDatabase.ExecSql(sql, pUpdate)

            End If

        End If
        ' File watching and field binding run even when CalcEngine.AddLink returned False.
        addScenePdf(fd, linkPath)
        ApplyFieldBinding(fd, sheetId, r, c, linkPath, linkDisplay, True)

L1:
        On Error Resume Next
        ' The recordset reference is released here on both the normal and the error path.
        rs = Nothing
        If eventsDisabled Then
            EnableEvents()
        End If
        If unprotected Then
            ProtectWorkbook(0)
        End If
        Exit Sub
L2:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "add Link", True, False)
        Resume L1
    End Sub
#End Region


#Region " 插入文件观察"
    ''' <summary>
    ''' 添加转换的pdf文件观察
    ''' </summary>
    Private Sub addScenePdf(ByVal fld As XlField, ByVal linkPath As String)
        ' The handler is given the field and its owner before any checks. The method then returns
        ' without watching when the file does not exist or the field has no property bindings. It
        ' also returns when no binding is an Office-document property, file property or
        ' PDF-conversion type.
        Dim handler As New FileChangeHandler()
        handler.Field = fld
        handler.Owner = Me
        If String.IsNullOrEmpty(linkPath) OrElse Not IO.File.Exists(linkPath) Then
            Exit Sub
        End If
        If handler.Field.PropBinds Is Nothing OrElse handler.Field.PropBinds.Count = 0 Then
            Exit Sub
        End If

        Dim canView As Boolean = False
        For Each propBind As ESRtFldPropBind In handler.Field.PropBinds
            If propBind.Type = FldPropType.ESS_OFFICEDOCPROP OrElse propBind.Type = FldPropType.ESS_FILEPROP OrElse propBind.Type = FldPropType.ESS_PDFCONVERT Then
                canView = True
                Exit For

            End If


        Next

        If Not canView Then Exit Sub

        ' The watcher covers the file's folder, filtered to its exact name, so only changes to
        ' that file reach handler.OnFileChanged.
        Dim tmpFiles As New FileSystemWatcher(IO.Path.GetDirectoryName(linkPath), IO.Path.GetFileName(linkPath))
        AddHandler tmpFiles.Changed, AddressOf handler.OnFileChanged

        tmpFiles.EnableRaisingEvents = True

    End Sub

    ''' <summary>
    ''' For each row of case_link (link fields) or case_pic (all other fields) with this field and
    ''' path, the field binding is applied again at that row's cell with an empty display.
    ''' </summary>
    Private Sub deleteSceneCommonFile(ByVal fld As XlField, ByVal linkPath As String)
        Dim sql, tableName As String
        tableName = IIf(fld.BaseType = CESEnum_BaseType.ESS_LINK, "case_link", "case_pic")
        sql = "select r,c  from  " & tableName & " where kk=? and rtfId=? and path=? "
        Dim p As New cESParams()
        p.SetText(0, "kk", _caseKey)
        p.SetInt(1, "rtfId", fld.fldId)
        p.SetText(2, "path", linkPath)
        Dim cols, rows As Integer
        Dim rs As IESRecordset = CaseDatabase.ExecQuery(sql, p)
        Using rs
            Do While Not rs.eof
                rows = rs.fields(0)
                cols = rs.fields(1)
                ApplyFieldBinding(fld, fld.sheetId, rows, cols, linkPath, "", True)

                rs.MoveNext()
            Loop
        End Using

    End Sub

#End Region

End Class
