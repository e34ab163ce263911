' Adds a picture file to a picture field cell of the case workbook, records it in the local
' case_pic table and fires the field's triggers and file tracking. It also reads the link path
' stored for the active cell in TblDocControl. For shared documents, it turns case_pic and
' case_link rows into entries on m_oUpdStack. AddPicture and GetLinkPath depend on the active
' sheet, cell and field that m_oOperator and m_oActF expose. Both route every exit through a label
' that restores state. With Option Compare Text, the = and <> string tests below ignore case.
Option Compare Text

Imports CLDBCommon

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' If sh, r or c is zero, the picture goes into the active cell and active field. Otherwise the
    ''' given cell must lie inside a field. Only fields whose base type is picture go on to change
    ''' the cell.
    ''' </summary>
    Friend Sub AddPicture(path As String, Optional ByVal sh As Integer = 0, _
                  Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0, _
                  Optional ByVal fileSizeLimit As String = "", _
                  Optional autoCompress As Boolean = False)
        Dim rowId As String = ""
        Dim picName As String = ""
        Dim w, h, rtfId, col, row As Integer
        Dim fCaseFld As XlField
        Dim disabled, disProtected As Boolean
        Dim dictBrcdVals As New Dictionary(Of String, String)
        Dim dictVals As New Dictionary(Of String, String)
        Dim brcdMetaBuf As String = ""
        Dim attsBuf As String = ""
        Dim triggers As New XlRng
        fCaseFld = Nothing
        On Error GoTo errH
        ' When the file is over the limit, error 55604 with autoCompress set compresses a copy
        ' into the session work folder under the same file name. Any other failure raises the
        ' stored error.
        If g_oHome.CheckFileLimit(path, "pic", fileSizeLimit) = False Then
            If g_oHome.ErrNumber = 55604 And autoCompress Then
                Dim filePath As String = g_newConnState.loginInfo.workDir & "\" & g_newConnState.loginInfo.sesId & "\" & System.IO.Path.GetFileName(path)
                If Not CompressImage(path, filePath, fileSizeLimit, 1080) Then
                    Err.Raise(g_oHome.errNumber, , g_oHome.ErrDescription)
                End If
                ' From here on, the database row, the file watch and FileChange all use the
                ' compressed copy instead of the original.
                path = filePath
            Else
                Err.Raise(g_oHome.errNumber, , g_oHome.ErrDescription)
            End If
        End If
        ' Both calls report whether they changed state, so EchoOff only re-enables events or
        ' re-protects the book when this call undid them.
        disabled = DisableEvent()
        disProtected = UnProtectBook()
        ' Or evaluates all three tests, so any single zero argument selects the active cell.
        If sh = 0 Or r = 0 Or c = 0 Then
            rtfId = m_oOperator.activeSheetId
            row = m_oOperator.activeRow
            col = m_oOperator.activeColumn
            fCaseFld = m_oActF
        Else
            ' fCaseFld is read after this call, so the field found for the cell comes back through
            ' this argument. If it stays Nothing, the next check exits.
            If Not CheckCellInFld(sh, r, c, r, c, fCaseFld) Then GoTo EchoOff
            rtfId = sh
            row = r
            col = c
        End If
        If fCaseFld Is Nothing Then GoTo EchoOff
        If fCaseFld.BaseType <> CESEnum_BaseType.ESTypePic Then GoTo EchoOff


        ' Barcode decoding fills dictBrcdVals, brcdMetaBuf, dictVals and attsBuf, which
        ' GetTriggerObjs and CreTriggerObjs reuse below. A failed decode exits before the cell is
        ' touched.
        If CheckDecodeFld(fCaseFld) Then
            If Not DecodeBarcode(path, row, col, fCaseFld, Nothing, dictBrcdVals, brcdMetaBuf, dictVals, attsBuf, "") Then
                GoTo EchoOff
            End If
        End If

        ' A non-empty cell value names the existing picture, which is removed before the new one
        ' is placed.
        Dim bufVal As Object = m_oOperator.GetCellVal(rtfId, row, col, "")
        If CStr(bufVal) <> "" Then
            m_oOperator.deletePic(bufVal)
        End If

        ' Clears any earlier case_pic row for the same document, sheet, row and column, so the
        ' insert below leaves one row for the cell. The parameter order matches the order of the ?
        ' marks.
        Dim sqlBuf As String = "delete from case_pic where kk=? and r = ? and c = ? and sh=?"
        Dim ps As New CLDBCommon.cESParams
        ps.SetText(0, "kk", m_sKk)
        ps.SetInt(1, "r", row)
        ps.SetInt(2, "c", col)
        ps.SetInt(3, "sh", rtfId)
        m_oDbaLocal.ExecSql(sqlBuf, ps)


        '设置包含二维码
        Dim useBarCode As Boolean = False
        If fCaseFld.StdType = CESEnum_StdType.escasepictype_2ddecode Then
            useBarCode = True
        End If
        ' picName, w and h are filled by this call and then stored in the case_pic row.
        If m_oOperator.AddPicture(rtfId, row, col, path, picName, True, useBarCode, fCaseFld.fld2dBarcodeType, True, w, h) Then
            '添加共享文件的支持
            If EnableShareDoc Then
                ' Keeps a comma-separated list of names, the same form MakeUpdStackPicsForShareDoc
                ' splits into a name filter.
                PubFunc.AppItemToList(picName, m_sUpdStackPicNames, ",", False)
            End If
            If rowId = "" Then
                ps = New CLDBCommon.cESParams
                ps.SetText(0, "kk", m_sKk)
                ps.SetText(1, "no", "")
                ps.SetInt(2, "state", 0)
                ps.SetText(3, "name", picName)
                ' The type is the extension with its dot, for example "D:\scan\id.jpg" gives
                ' ".jpg".
                ps.SetText(4, "type", Mid(path, InStrRev(path, ".")))
                ps.SetText(5, "path", path)
                ps.SetInt(6, "rtfId", fCaseFld.fldId)
                ps.SetInt(7, "sh", rtfId)
                ps.SetInt(8, "r", row)
                ps.SetInt(9, "c", col)
                ps.SetInt(10, "w", w)
                ps.SetInt(11, "h", h)
                m_oDbaLocal.InsertTable("case_pic", ps)
            Else
                ' The update binds parameters positionally, so indexes 0 to 19 follow the SET
                ' columns in order. kk and the row id come last for the WHERE clause.
                sqlBuf = "update case_pic set name=?,path=?,type=?,rtfId=?,sh=?,r=?,c=?," & _
                        "haveThumbnail=?,thumbnailName=?,thumbnailPath=?,w=?,h=? "
                sqlBuf = sqlBuf & ",saveInto=?,NFSFolderId=?,RelaFolder=?,PhyFileName=?,folderPath=?,Ip=?,port=?,fromNo=? "
                sqlBuf = sqlBuf & " where kk=? and rowId=?"
                ps = New CLDBCommon.cESParams
                ps.SetText(0, "name", picName)
                ps.SetText(1, "path", path)
                ps.SetText(2, "type", Mid(path, InStrRev(path, ".")))
                ps.SetInt(3, "rtfId", fCaseFld.fldId)
                ps.SetInt(4, "sh", rtfId)
                ps.SetInt(5, "r", row)
                ps.SetInt(6, "c", col)
                ps.SetInt(7, "haveThumbnail", 0)
                ps.SetText(8, "thumbnailName", "")
                ps.SetText(9, "thumbnailPath", "")
                ps.SetInt(10, "w", w)
                ps.SetInt(11, "h", h)


                ps.SetInt(12, "saveInto", 0)
                ps.SetInt(13, "NFSFolderId", 0)
                ps.SetText(cstCFENHMETAFILE, "RelaFolder", "")
                ps.SetText(15, "PhyFileName", "")
                ps.SetText(16, "folderPath", "")
                ps.SetText(17, "Ip", "")
                ps.SetInt(18, "port", 0)
                ps.SetText(19, "fromNo", "")

                ps.SetText(20, "kk", m_sKk)
                ps.SetText(21, "_ROWID_", rowId)
                m_oDbaLocal.ExecSql(sqlBuf, ps)

            End If
        End If
        Dim RcTab As XlTable = Nothing
        ' Re-checks the cell with the free-table style to obtain RcTab, whose LocalName selects
        ' the trigger objects.
        If Not CheckCellInFld(fCaseFld.sheetId, row, col, row, col, fCaseFld, CESEnum_TabStyle.CESFreeTab, RcTab) Then GoTo EchoOff
        GetTriggerObjs(RcTab.LocalName, fCaseFld, dictBrcdVals, brcdMetaBuf, dictVals, attsBuf, "")
        CreTriggerObjs(dictBrcdVals, brcdMetaBuf, dictVals, attsBuf, True, triggers, True)
        AddFileWatch(fCaseFld, path)
        FileChange(fCaseFld, rtfId, row, col, path, "")
' Normal completion, every early GoTo and the error handler all land here. Resume Next keeps the
' restore steps from raising.
EchoOff:
        On Error Resume Next
        If disabled Then EnableEvent()
        If disProtected Then ProtectBook()
        Exit Sub
errH:
        ' After the message is shown, control resumes at EchoOff so events and protection are
        ' still restored.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "add pic", True, False)
        Resume EchoOff
    End Sub
    '-------------------------------------------------------------------------------------
    ' 函数: 获取表单连接（可能的触发表单）:与NF一样。+2012-05-08 :-去除&+增加生成的代码
    ' 参数：
    ' 返回：暂定16行不明确，当后面有像确认发文支持多个连接时，再定
    '-------------------------------------------------------------------------------------
    Friend Function GetLinkPath() As String
        Dim sSql As String
        Dim oPars As cESParams
        Dim oRs As IESRecordset
        Dim rc25 As String

        Dim atRowId As Integer
        Dim atColId As Integer
        Dim atSheetId As Integer

        Dim sCode As String
        Dim bNeedConvert As Boolean

        ' The result stays empty when there is no active field, no matching row, or an error
        ' before the final assignment.
        GetLinkPath = ""
        '未获取到界面元素域对象时返回空
        If m_oActF Is Nothing Then
            Exit Function
        End If

        bNeedConvert = False
        On Error GoTo errH

        '生成解析Code的条件；先获取
        atSheetId = m_oOperator.GetSheetActived
        atRowId = m_oOperator.GetRowActived
        atColId = m_oOperator.GetColActived

        ' Rows are matched by document key, the active field id stored in BaseType, and the active
        ' row and column. The active sheet is read but not used in the filter.
        sSql = "select OtherId,AtSheetId,AtRowId,AtColId From TblDocControl Where DocId=@DocId and BaseType=@BaseType and AtRowId=@AtRowId and AtColId=@AtColId"

        oPars = New cESParams
        oPars.SetText(0, "@DocId", m_sKk)
        oPars.SetInt(1, "@BaseType", m_oActF.fldId)
        oPars.SetInt(2, "@AtRowId", atRowId)
        oPars.SetInt(3, "@AtColId", atColId)
        oRs = m_oDbaLocal.ExecQuery(sSql, oPars)
        Using oRs
            If Not oRs.eof Then
                ' A non-empty second column is returned as is. Otherwise the third column supplies
                ' the code to convert.
                rc25 = oRs.fields(1)
                If rc25 <> "" Then
                Else
                    sCode = oRs.fields(2, "")
                    If String.IsNullOrEmpty(sCode) Then
                        ' With no code, OtherId is passed on with bNeedConvert left False. A code
                        ' sets it True so linkToLocal converts it for the current cell.
                        sCode = oRs.fields(0) '文件名称
                    Else
                        '需要转换成当前单元格下的Code
                        bNeedConvert = True
                    End If

                    rc25 = g_oEMnew.linkToLocal(m_sKk, RcId, sCode, bNeedConvert)
                    ' linkToLocal reports failure through ErrNumber, which is re-raised here into
                    ' errH.
                    If g_oEMnew.ErrNumber <> 0 Then
                        Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
                    End If
                End If
            Else
                rc25 = ""
            End If
        End Using

        GetLinkPath = rc25

errHExit:
        On Error Resume Next
        oRs = Nothing
        Exit Function

errH:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "XlCaseBook.GetLinkPath", True)
        Resume errHExit
    End Function
    ''' <summary>
    ''' Loads case_pic rows for the given names and queues one picture update per row on
    ''' m_oUpdStack.
    ''' </summary>
    Private Sub MakeUpdStackPicsForShareDoc(ByVal updStackPicNames As String)
        Dim params As New cESParams
        DBHelper.SetCol(params, "kk", m_sKk, ESDataTypes.esString, False, Nothing, False, -1)

        If updStackPicNames.Contains(",") Then
            ' Several names become a quoted IN list with quotes doubled, for example "a,b'c" gives
            ' ('a','b''c'). A single name is matched by plain equality.
            DBHelper.SetCol(params, "name", "('" + updStackPicNames.Replace("'", "''").Replace(",", "','") + "')", ESDataTypes.esString, False, " in ", True, -1)
        Else
            DBHelper.SetCol(params, "name", updStackPicNames, ESDataTypes.esString, False, Nothing, False, -1)
        End If

        Dim rs As IESRecordset = m_oDbaLocal.SelectTable("case_pic", "no,rtfId,sh,r,c", params, Nothing, Nothing, Nothing, Nothing)
        Dim rng As New XlRng
        Using rs
            While Not rs.eof
                rng = New XlRng
                ' The range covers one cell at r and c on sheet sh, and each value defaults to 1
                ' when missing. The -1 arguments leave the end row and column unset.
                rng.SetRng(rs.fieldsInt("r", 1), rs.fieldsInt("c", 1), -1, -1, rs.fieldsInt("sh", 1))
                ' The value is a one-by-one array holding the row's no column.
                Dim val(0, 0) As Object
                val(0, 0) = rs.fieldsText("no", "")

                ' 把它加到m_oUpdStack中
                m_oUpdStack.Add(New tUpdInfo() With _
                    {.Rng = rng, .Bt = CESEnum_BaseType.vt_wfPicBk, _
                     .Val = val, .fId = rs.fieldsInt("rtfId", 0), _
                     .Lock = LockSyncData OrElse g_oOperator.GetCellLock(rng.sheetIdx, rng.r1, rng.c1)})
                rs.MoveNext()
            End While

        End Using
    End Sub

    ''' <summary>
    ''' Works like MakeUpdStackPicsForShareDoc, but reads case_link and queues link updates instead
    ''' of pictures.
    ''' </summary>
    Private Sub MakeUpdStackLinksForShareDoc(ByVal updStackLinkNames As String)
        Dim params As New cESParams
        DBHelper.SetCol(params, "kk", m_sKk, ESDataTypes.esString, False, Nothing, False, -1)
        Dim tmp As String = "('" + updStackLinkNames.Replace("'", "''").Replace(",", "','") + "')"
        ' Each key is matched against rtfId, Rn and Cn joined by underscores, for example
        ' "12_3_4". Even one key is wrapped as an IN list, for example ('12_3_4').
        DBHelper.SetCol(params, "[rtfId]||'_'||[Rn]||'_'||[Cn]", tmp, ESDataTypes.esString, False, " in ", True, -1)

        Dim rs As IESRecordset = m_oDbaLocal.SelectTable("case_link", "no,rtfId,sh,r,c", params, Nothing, Nothing, Nothing, Nothing)
        Dim rng As New XlRng
        Using rs
            While Not rs.eof
                rng = New XlRng
                ' The same one-cell range rule applies, with sh, r and c each defaulting to 1.
                rng.SetRng(rs.fieldsInt("r", 1), rs.fieldsInt("c", 1), -1, -1, rs.fieldsInt("sh", 1))
                Dim val(0, 0) As Object
                val(0, 0) = rs.fieldsText("no", "")

                ' 把它加到m_oUpdStack中
                m_oUpdStack.Add(New tUpdInfo() With _
                    {.Rng = rng, .Bt = CESEnum_BaseType.vt_wfLinkBk, _
                     .Val = val, .fId = rs.fieldsInt("rtfId", 0), _
                     .Lock = LockSyncData OrElse g_oOperator.GetCellLock(rng.sheetIdx, rng.r1, rng.c1)})
                rs.MoveNext()
            End While

        End Using
    End Sub
End Class
