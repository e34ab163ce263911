' Inserts pictures and file links into field cells of an Excel-backed case book and records each
' one in a local database table. AddPicture checks the file size limit and resolves the target
' cell, using the active cell when any coordinate is zero. It then requires a picture-type field,
' optionally decodes a barcode, places the picture through m_oOperator, stores its placement in
' TblPicWH and rebuilds trigger objects. AddLink does the same for link-type fields through
' case_link, and GetLinkPath reads that row back, downloading the file when no local path is
' stored. Events and book protection are switched off before changes and restored on exit only
' when the returned flags say this code switched them.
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
    '-------------------------------------------------------------------------------------
    ' 函数: 插入图片
    ' 参数：
    '   path：文件名(文件本身需放在c盘根目录下）
    '   sh ,r,c ：插入的位置（定位到Excel单元）
    '   fileSizeLimit:文件大小限制，比如XML、PDF的加载大小可能与能处理的不一样大
    '-------------------------------------------------------------------------------------
    Friend Sub AddPicture(path As String, Optional sh As Integer = 0, Optional r As Integer = 0,
                        Optional c As Integer = 0, Optional fileSizeLimit As String = "")
        Dim sSql As String
        Dim sPicName As String = ""
        Dim bDisable As Boolean
        Dim fld1 As XlField = Nothing
        '新增一个控件属性，用于记录位图大小和单元格大小的比例
        Dim nShapLeft As Integer
        Dim nShapTop As Integer
        Dim barcodeAtFillId As String = ""

        ' Any runtime error is reported by errH and then resumes at errHExit, so cleanup runs on
        ' both success and failure.
        On Error GoTo errH
        ' A failed size check becomes a raised error carrying the number and description held by
        ' g_oHome, so errH reports it like any other error.
        If Not g_oHome.CheckFileLimit(path, "图片大小", fileSizeLimit) Then
            Err.Raise(g_oHome.ErrNumber, , g_oHome.ErrDescription)
        End If
        Dim bUnProtectBook As Boolean
        ' The flags returned here decide whether errHExit re-enables events and re-protects the
        ' book.
        bDisable = DisableEvent()
        '20150616：插入完图片，锁定
        bUnProtectBook = UnProtectBook(False)
        ' A zero in any coordinate discards all three, so AddPicture(p, 2, 5, 0) targets the
        ' active sheet, row and column and uses the active field m_oActF.
        If sh = 0 Or r = 0 Or c = 0 Then
            '定位到已有单元格
            sh = m_oOperator.GetSheetActived
            r = m_oOperator.GetRowActived
            c = m_oOperator.GetColActived
            fld1 = m_oActF
        Else
            ' CheckCellInFld fills fld1 with the field covering the cell; if it returns False, the
            ' method leaves quietly without reporting an error.
            If Not CheckCellInFld(sh, r, c, r, c, fld1, Nothing, Nothing, Nothing, Nothing, Nothing) Then
                GoTo errHExit
            End If
        End If

        ' Leaves without inserting anything when no field is found or the field is not a picture
        ' field.
        If fld1 Is Nothing Then
            GoTo errHExit
        End If
        If fld1.BaseType <> CESEnum_BaseType.cesPicture Then
            GoTo errHExit
        End If

        Dim oPars As cESParams
        Dim v As Object

        Dim dicParam As New Dictionary(Of String, String)
        Dim dicParam2 As New Dictionary(Of String, String)
        Dim key2 As String = ""
        Dim oRng As New XlRng()
        Dim triggerAtFillId As String = ""
        Dim ch As XlTable

        '图片，如果支持自动解码，可以判断是否为二维码。如果是，自动生成二维码的图片，插入到文本内容中。并且返回内容
        'path:需要插入的图片名称
        '增加二维码不解码，直接插入二维码的图片功能
        If CheckDecodeFld(fld1) Then
            If Not DecodeBarcode(path, r, c, fld1, Nothing, dicParam, key2, dicParam2, triggerAtFillId, "") Then
                GoTo errHExit
            End If
        End If

        '转换R,C,CR为最后的位置
        v = m_oOperator.R(sh, r, c)

        '第二调用OCX完成图片的旋转
        If CStr(v) <> "" Then
            m_oOperator.RotatePic(v)
        End If

        sSql = "Select SheetId,RowId From TblField Where FldId=@FldId"
        oPars = New cESParams
        oPars.SetText(0, "@FldId", m_sKk)
        oPars.SetInt(1, "@RowId", r)
        oPars.SetInt(2, "@ColId", c)
        m_oDbaLocal.ExecSql(sSql, oPars)

        Dim bIsSeal As Boolean = False
        ' Fields whose standard type is stdChapter are handed to AddPicToBook as seals.
        If fld1.StdType = CESEnum_StdType.stdChapter Then bIsSeal = True

        ' A TblPicWH row is written only when AddPicToBook succeeds; the trigger rebuild below
        ' runs either way.
        If m_oOperator.AddPicToBook(sh, r, c, path, sPicName, , bIsSeal, fld1.fld2dBarcodeType) Then
            '获取图片的缩放比例
            m_oOperator.GetPicDim(sh, r, c, nShapLeft, nShapTop)
            If barcodeAtFillId = "" Then
                oPars = New cESParams()
                oPars.SetText(0, "@AddWordID", m_sKk)
                oPars.SetText(1, "@BarcodeAtFillId", "")
                oPars.SetInt(2, "@IsCodeFill", 0)
                oPars.SetText(3, "@PicName", sPicName)
                ' InStrRev finds the last backslash and Mid keeps everything from it, so the
                ' backslash stays: "C:\img\a.png" gives "\a.png".
                oPars.SetText(4, "@FormatTitle", Mid(path, InStrRev(path, "\", -1, vbTextCompare)))
                oPars.SetText(5, "@FullPath", path)
                oPars.SetInt(6, "@FldId", fld1.fldId)
                oPars.SetInt(7, "@SheetId", sh)
                oPars.SetInt(8, "@RowId", r)
                oPars.SetInt(9, "@ColId", c)
                oPars.SetInt(10, "@MRowId", nShapLeft)
                oPars.SetInt(11, "@MColId", nShapTop)
                m_oDbaLocal.InsertTable("TblPicWH", oPars, Nothing, Nothing)
            Else '如果二维码地址或条形码地址为空时，新增二维码条形码切图数据
                'RowId  = 0 ,行号默认0
                'MRowId = @MsgCtrl1; 图片在单元格原有的rowId
                'MSort = case IsCodeFill then 11111 else 9999 end--二维码条形码：11111，电子印章:9999
                'PicHId = @MSort
                sSql = "insert into TblPicWH(FldId,BarcodeAtFillId,IsCodeFill,PicName,FormatTitle,FullPath,AddWordID,MsgAlert1,RowId,MRowId,MSort)"
                sSql &= "SELECT @FldId, @BarcodeAtFillId,case @IsCodeFill when 1 then 1 else 0 end, @PicName, @FormatTitle,"
                sSql &= "@FullPath,@AddWordID, @MsgAlert1,0 , @MRowId,case @IsCodeFill when 1 then 11111 else 9999 end"
                oPars = New cESParams
                oPars.SetText(0, "@PicName", sPicName)
                oPars.SetText(1, "@FullPath", path)
                oPars.SetText(2, "@FormatTitle", Mid(path, InStrRev(path, "\", -1, vbTextCompare)))
                oPars.SetInt(3, "@FldId", fld1.fldId)
                oPars.SetInt(4, "@SheetId", sh)
                oPars.SetInt(5, "@RowId", r)
                oPars.SetInt(6, "@ColId", c)
                oPars.SetInt(7, "@PicHId", 0)
                oPars.SetText(8, "@MsgAlert1", "")
                oPars.SetText(9, "@MsgAlert2", "")
                oPars.SetInt(10, "@MRowId", nShapLeft)
                oPars.SetInt(11, "@MColId", nShapTop)
                oPars.SetInt(12, "@IsCodeFill", 0)
                oPars.SetInt(13, "@MsgCtrl1", 0)
                oPars.SetText(14, "@MsgCtrl2", "")
                oPars.SetText(15, "@MsgCtrl3", "")
                oPars.SetText(16, "@AddTime", "")
                oPars.SetText(17, "@Remark", "")
                oPars.SetInt(18, "@MSort", 0)
                oPars.SetText(19, "@AddWord", "")
                oPars.SetText(20, "@AddWordID", m_sKk)
                oPars.SetText(21, "@BarcodeAtFillId", barcodeAtFillId)
                m_oDbaLocal.ExecSql(sSql, oPars, Nothing, False)
            End If
        End If

        '绑定触发Id的方式存储
        ch = Nothing
        If Not CheckCellInFld(fld1.sheetId, r, c, r, c, fld1, CESEnum_TabStyle.simple, ch, Nothing, Nothing, Nothing) Then
            GoTo errHExit
        End If
        '获取绑定Id的单元格对象集合（当触发滑动时，需要把相应的Trigger相关的所有都创建上。
        Call GetTriggerObjs(ch.LocalName, fld1, dicParam, key2, dicParam2, triggerAtFillId, "")
        CreTriggerObjs(dicParam, key2, dicParam2, triggerAtFillId, True, oRng)
errHExit:
        ' Resume Next keeps a failure inside the cleanup from raising again.
        On Error Resume Next
        If bDisable Then EnableEvent()
        If bUnProtectBook Then ProtectBook(0)
        Exit Sub

errH:
        ' After the error is shown against the Excel window, Resume clears the error state and
        ' jumps to cleanup.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "XlCaseBook.AddPicture", True)
        Resume errHExit
    End Sub

#End Region

#Region "add Link"
    ''' <summary>
    ''' 给外边的 通过此函数取得 link的路径 调用的是cell.value;
    ''' 内部如果直接调用link.value 则不会下载文件 到本地
    ''' </summary>
    Friend Function GetLinkPath() As String
        Dim es2 As CLDBCommon.cESParams
        ' The result stays "" when there is no active field, no matching case_link row, or any
        ' error occurs.
        GetLinkPath = ""
        If m_oActF Is Nothing Then Exit Function
        Dim fromPath As Boolean = False
        On Error GoTo errH
        Dim col, row As Integer
        ' rtfId holds the sheet id, but the query matches the rtfId column against the active
        ' field's id.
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
                ' Column 1 is path; a non-empty value is returned directly with no download.
                temp = rs2(1) '先看是否已有本地路径.
                If temp = "" Then
                    ' A non-empty fromNo is used as the file number with fromPath True; otherwise
                    ' the no column is used with fromPath False.
                    fileNo = rs2(2, "")
                    If String.IsNullOrEmpty(fileNo) Then
                        fileNo = rs2(0)
                    Else
                        fromPath = True
                    End If

                    CesControl.ShowWaiting(LoadResString("32507", "正在下载..."), 0, True, 3000)

                    ' linkToLocal returns the local path; a non-zero ErrNumber is raised, so errH
                    ' runs and the function returns "".
                    temp = g_oEMnew.linkToLocal(m_sKk, Me.RcId, fileNo, fromPath)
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
        ' EndWaiting is called on every exit, even when no waiting message was shown.
        CesControl.EndWaiting()
        Exit Function
errH:
        CesControl.EndWaiting()
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "getLinkPath", True, False)
        Resume EchoOff
    End Function
    ''' <summary>
    ''' Binds a file path to a link-field cell, shows it through m_oOperator, keeps one case_link
    ''' row per key, field, row and column, and starts watching the file.
    ''' </summary>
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
        If g_oHome.CheckFileLimit(path, "Link", fileSizeLimit) = False Then
            Err.Raise(g_oHome.errNumber, , g_oHome.ErrDescription)
        End If

        ' Here rtfId carries the sheet id, stored in the sh column, while the rtfId column
        ' receives the field id.
        If sh = 0 Or r = 0 Or c = 0 Then
            rtfId = m_oOperator.activeSheetId
            row = m_oOperator.activeRow
            col = m_oOperator.activeColumn
            fCaseFld = m_oActF
        Else
            ' Unlike AddPicture, the field checks happen before events are disabled, so the early
            ' exits skip nothing that needs restoring.
            If Not CheckCellInFld(sh, r, c, r, c, fCaseFld) Then GoTo EchoOff
            rtfId = sh
            row = r
            col = c
        End If
        If fCaseFld Is Nothing Then GoTo EchoOff
        If fCaseFld.BaseType <> CESEnum_BaseType.ESTypeLink Then GoTo EchoOff

        disabled = DisableEvent()
        disProtected = UnProtectBook()
        ' Without a display name, the text after the last backslash is shown: "D:\docs\r.pdf"
        ' gives bl = 8 and "r.pdf". With no backslash, bl is 0 and Mid(path, 1) keeps the whole
        ' path. A trailing backslash makes bl equal Len(path), so the whole path is kept.
        If Not String.IsNullOrEmpty(displayName) Then
            temp = displayName
        Else
            temp = path
            bl = InStrRev(path, "\")
            If ((bl >= 0) And (bl < Len(path))) Then
                temp = Mid(path, bl + 1)
            End If
        End If
        ' MapPath_ fills type and fileName from the path.
        MapPath_(path, type, fileName)

        ' An existing row's _ROWID_ makes the save below an update instead of a second insert for
        ' the same cell.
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
            ' GetRnCn_ converts the cell to realSh and realCol according to the table style. With
            ' shared documents enabled, an entry such as "12_3_4" for field 12, sheet 3, column 4
            ' is appended to the comma-separated m_sUpdStackLinkNames.
            GetRnCn_(fCaseFld, RcTab.Style, row, col, realSh, realCol)
            If EnableShareDoc Then
                PubFunc.AppItemToList((fCaseFld.fldId) & "_" & realSh & "_" & realCol, m_sUpdStackLinkNames, ",", False)
            End If
            If rowId = "" Then
                es2 = New CLDBCommon.cESParams
                es2.SetText(0, "kk", m_sKk)
                ' New rows start with an empty no and state 0.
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
                ' The value named "_ROWID_" fills the rowId placeholder of the update.
                es2.SetText(10, "_ROWID_", rowId)
                m_oDbaLocal.ExecSql(sqlStr, es2)
            End If
        End If
        ' The file watch and FileChange run even when m_oOperator.AddLink returned False.
        AddFileWatch(fCaseFld, path)
        FileChange(fCaseFld, rtfId, row, col, path, temp)
EchoOff:
        On Error Resume Next
        rs2 = Nothing
        If disabled Then EnableEvent()
        ' Protection is restored only if UnProtectBook reported that it removed it.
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
