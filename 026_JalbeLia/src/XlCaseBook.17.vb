Option Strict Off
Option Explicit On
Imports ESSql10
Imports ObtaTor.CesControl
Imports EsBarcode
Imports System.Windows.Forms
Imports ObtaTor

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "add pic"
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
        If g_oHome.CheckFileLimit(path, "pic", fileSizeLimit) = False Then
            ' Only error 55604 with autoCompress set leads to compression. Every other failed
            ' limit check is raised as the original error.
            If g_oHome.ErrNumber = 55604 And autoCompress Then
                ' The copy goes to workDir\sesId\ under the source file name. Two sources with the
                ' same file name land on the same target.
                Dim filePath As String = g_newConnState.loginInfo.workDir & "\" & g_newConnState.loginInfo.sesId & "\" & System.IO.Path.GetFileName(path)
                If Not CompressImage(path, filePath, fileSizeLimit, 1080) Then
                    Err.Raise(g_oHome.errNumber, , g_oHome.ErrDescription)
                End If
                ' From here on, the database row, the watcher and FileChange all use the
                ' compressed copy. The source file is no longer used.
                path = filePath
            Else
                Err.Raise(g_oHome.errNumber, , g_oHome.ErrDescription)
            End If
        End If
        ' The flags record whether this call changed event or protection state. EchoOff restores
        ' only what was changed here.
        disabled = DisableEvent()
        disProtected = UnProtectBook()
        ' If any of sh, r or c is 0, the active cell and the current field m_oActF are used.
        If sh = 0 Or r = 0 Or c = 0 Then
            rtfId = m_oOperator.activeSheetId
            row = m_oOperator.activeRow
            col = m_oOperator.activeColumn
            fCaseFld = m_oActF
        Else
            ' CheckCellInFld sets fCaseFld to the field containing the cell.
            If Not CheckCellInFld(sh, r, c, r, c, fCaseFld) Then GoTo EchoOff
            rtfId = sh
            row = r
            col = c
        End If
        If fCaseFld Is Nothing Then GoTo EchoOff
        If fCaseFld.BaseType <> CESEnum_BaseType.ESTypePic Then GoTo EchoOff


        If CheckDecodeFld(fCaseFld) Then
            If Not DecodeBarcode(path, row, col, fCaseFld, Nothing, dictBrcdVals, brcdMetaBuf, dictVals, attsBuf, "") Then
                GoTo EchoOff
            End If
        End If

        ' The picture already in the cell is deleted before the new one is placed, so the cell
        ' never holds two.
        Dim bufVal As Object = m_oOperator.GetCellVal(rtfId, row, col, "")
        If CStr(bufVal) <> "" Then
            m_oOperator.deletePic(bufVal)
        End If

        ' Any earlier row for this cell is removed first, so the insert below leaves one case_pic
        ' row per kk/sheet/row/column.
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
        If m_oOperator.AddPicture(rtfId, row, col, path, picName, True, useBarCode, fCaseFld.fld2dBarcodeType, True, w, h) Then
            '添加共享文件的支持
            If EnableShareDoc Then
                PubFunc.AppItemToList(picName, m_sUpdStackPicNames, ",", False)
            End If
            If rowId = "" Then
                ps = New CLDBCommon.cESParams
                ps.SetText(0, "kk", m_sKk)
                ps.SetText(1, "no", "")
                ps.SetInt(2, "state", 0)
                ps.SetText(3, "name", picName)
                ' The type is the extension including the dot: "C:\a\b.png" gives ".png". With no
                ' dot, InStrRev returns 0, Mid rejects a start of 0, and errH runs.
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
                ' cstCFENHMETAFILE is 14, so it fills the RelaFolder slot between 13 and 15.
                ' Changing that constant shifts this parameter's index.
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
        ' Triggers, the file watch and FileChange run only for cells of a free-style table.
        If Not CheckCellInFld(fCaseFld.sheetId, row, col, row, col, fCaseFld, CESEnum_TabStyle.CESFreeTab, RcTab) Then Exit Sub
        GetTriggerObjs(RcTab.LocalName, fCaseFld, dictBrcdVals, brcdMetaBuf, dictVals, attsBuf, "")
        CreTriggerObjs(dictBrcdVals, brcdMetaBuf, dictVals, attsBuf, True, triggers, True)
        AddFileWatch(fCaseFld, path)
        FileChange(fCaseFld, rtfId, row, col, path, "")
' On Error Resume Next keeps a failure during cleanup from re-entering errH.
EchoOff:
        On Error Resume Next
        If disabled Then EnableEvent()
        If disProtected Then ProtectBook()
        Exit Sub
errH:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "add pic", True, False)
        ' Resume clears the error state and runs the same cleanup as a normal exit.
        Resume EchoOff
    End Sub

#End Region

#Region "add Link"
    ''' <summary>
    ''' 给外边的 通过此函数取得 link的路径 调用的是cell.value;
    ''' 内部如果直接调用link.value 则不会下载文件 到本地
    ''' </summary>
    Friend Function GetLinkPath() As String
        Dim es2 As CLDBCommon.cESParams
        GetLinkPath = ""
        If m_oActF Is Nothing Then Exit Function
        Dim fromPath As Boolean = False
        On Error GoTo errH
        Dim col, row As Integer
        Dim rtfId As Integer = m_oOperator.activeSheetId
        row = m_oOperator.activeRow
        col = m_oOperator.activeColumn
        Dim rs2 As CLDBCommon.IESRecordset
        Dim fileNo, temp As String

        Dim sqlStr As String = "select no,path,fromNo from case_link where kk=? and rtfId=? and r = ? and c = ?"
        es2 = New CLDBCommon.cESParams
        es2.SetText(0, "kk", m_sKk)
        es2.SetInt(1, "rtfId", m_oActF.fldId)
        es2.SetInt(2, "r", row)
        es2.SetInt(3, "c", col)
        rs2 = m_oDbaLocal.ExecQuery(sqlStr, es2)
        Using (rs2)
            If Not (rs2.eof) Then
                temp = rs2(1) '先看是否已有本地路径.
                If temp = "" Then
                    fileNo = rs2(2, "")
                    If String.IsNullOrEmpty(fileNo) Then
                        fileNo = rs2(0)
                    Else
                        ' fromPath tells linkToLocal that the number came from fromNo rather than
                        ' no.
                        fromPath = True
                    End If

                    ' The waiting box is closed on both the normal path and the error path.
                    CesControl.ShowWaiting(LoadResString("32507", "正在下载..."), 0, True, 3000)

                    temp = g_oEMnew.linkToLocal(m_sKk, Me.RcId, fileNo, fromPath)
                    ' A failed download goes to errH, and the function returns "".
                    If g_oEMnew.ErrNumber <> 0 Then Err.Raise(g_oEMnew.ErrNumber, Description:=g_oEMnew.ErrDescription)
                End If
            Else
                temp = ""
            End If
        End Using
        GetLinkPath = temp
EchoOff:
        On Error Resume Next
        rs2 = Nothing
        CesControl.EndWaiting()
        Exit Function
errH:
        CesControl.EndWaiting()
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "getLinkPath", True, False)
        Resume EchoOff
    End Function
    Friend Sub AddLink(ByVal path As String, Optional ByVal sh As Integer = 0, _
                        Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0, _
                        Optional ByVal fileSizeLimit As String = "", Optional displayName As String = "")
        Dim es2 As CLDBCommon.cESParams
        Dim col, row, rtfId As Integer
        Dim rs2 As CLDBCommon.IESRecordset
        Dim type As String = ""
        Dim temp As String = ""
        Dim rowId As String = ""
        Dim fileName As String = ""
        Dim bl As Integer
        Dim fCaseFld As XlField = Nothing
        Dim disabled, disProtected As Boolean
        Dim RcTab As XlTable

        On Error GoTo errH
        ' Links have no compression fallback. Any failed limit check is raised.
        If g_oHome.CheckFileLimit(path, "Link", fileSizeLimit) = False Then
            Err.Raise(g_oHome.errNumber, , g_oHome.ErrDescription)
        End If

        If sh = 0 Or r = 0 Or c = 0 Then
            rtfId = m_oOperator.activeSheetId
            row = m_oOperator.activeRow
            col = m_oOperator.activeColumn
            fCaseFld = m_oActF
        Else
            If Not CheckCellInFld(sh, r, c, r, c, fCaseFld) Then GoTo EchoOff
            rtfId = sh
            row = r
            col = c
        End If
        If fCaseFld Is Nothing Then GoTo EchoOff
        If fCaseFld.BaseType <> CESEnum_BaseType.ESTypeLink Then GoTo EchoOff

        ' Events are disabled only after the field checks, so the earlier exits to EchoOff have
        ' nothing to restore.
        disabled = DisableEvent()
        disProtected = UnProtectBook()
        If Not String.IsNullOrEmpty(displayName) Then
            temp = displayName
        Else
            temp = path
            ' InStrRev returns 0 when there is no backslash, and then Mid(path, 1) is the whole
            ' path. "C:\docs\a.pdf" gives bl=8 and "a.pdf". A trailing backslash keeps the whole
            ' path.
            bl = InStrRev(path, "\")
            If ((bl >= 0) And (bl < Len(path))) Then
                temp = Mid(path, bl + 1)
            End If
        End If
        ' MapPath_ fills type and fileName from path.
        MapPath_(path, type, fileName)

        ' An existing row for this field and cell is updated in place. Otherwise a new row is
        ' inserted.
        Dim sqlStr As String = "select _ROWID_ from case_link where kk=? and rtfId=? and r = ? and c = ?"

        es2 = New CLDBCommon.cESParams
        es2.SetText(0, "kk", m_sKk)
        es2.SetInt(1, "rtfId", fCaseFld.fldId)

        es2.SetInt(2, "r", row)
        es2.SetInt(3, "c", col)
        rs2 = m_oDbaLocal.ExecQuery(sqlStr, es2)
        Using (rs2)
            If Not (rs2.eof) Then
                rowId = rs2(0)
            End If
        End Using


        If m_oOperator.AddLink(rtfId, row, col, path, temp) Then
            RcTab = DirectCast(fCaseFld.Parent, XlTable)
            '添加共享文件的支持
            Dim realCol As Integer
            Dim realSh As Integer
            ' The shared list is keyed by field id, real sheet and real column. Field 7, sheet 2,
            ' column 5 gives "7_2_5".
            GetRnCn_(fCaseFld, RcTab.Style, row, col, realSh, realCol)
            If EnableShareDoc Then
                PubFunc.AppItemToList((fCaseFld.fldId) & "_" & realSh & "_" & realCol, m_sUpdStackLinkNames, ",", False)
            End If
            If rowId = "" Then
                es2 = New CLDBCommon.cESParams
                es2.SetText(0, "kk", m_sKk)
                es2.SetText(1, "no", "")
                es2.SetInt(2, "state", 0)
                es2.SetText(3, "name", fileName)
                es2.SetText(4, "type", type)
                es2.SetText(5, "path", path)
                es2.SetInt(6, "rtfId", fCaseFld.fldId)
                es2.SetInt(7, "sh", rtfId)
                es2.SetInt(8, "r", row)
                es2.SetInt(9, "c", col)

                es2.SetText(10, "display", temp)
                es2.SetText(11, "fileName", fileName)

                m_oDbaLocal.InsertTable("case_link", es2)
            Else
                sqlStr = "update case_link set name=?,path=?,type=?,rtfId=?,sh=?,r=?,c=?,display = ?,fileName = ? where kk=? and rowId=?"
                es2 = New CLDBCommon.cESParams
                es2.SetText(0, "name", fileName)
                es2.SetText(1, "path", path)
                es2.SetText(2, "type", type)
                es2.SetInt(3, "rtfId", fCaseFld.fldId)
                es2.SetInt(4, "sh", rtfId)
                es2.SetInt(5, "r", row)
                es2.SetInt(6, "c", col)
                es2.SetText(7, "display", temp)

                es2.SetText(8, "fileName", fileName)
                es2.SetText(9, "kk", m_sKk)
                es2.SetText(10, "_ROWID_", rowId)
                m_oDbaLocal.ExecSql(sqlStr, es2)
            End If
        End If
        ' Runs whether or not m_oOperator.AddLink returned True.
        AddFileWatch(fCaseFld, path)
        FileChange(fCaseFld, rtfId, row, col, path, temp)
EchoOff:
        On Error Resume Next
        rs2 = Nothing
        If disabled Then EnableEvent()
        If disProtected Then ProtectBook()
        Exit Sub
errH:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "add Link", True, False)
        Resume EchoOff
    End Sub
#End Region

#Region "filewatch"
#End Region

End Class
