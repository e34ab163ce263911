Option Compare Text

Imports CLDBCommon

Partial Friend Class XlCaseBook
    Inherits XlBook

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

        ' Any error is reported in errH, which then resumes at errHExit so that events and book
        ' protection are restored.
        On Error GoTo errH
        ' The size check reports failure through the host's ErrNumber and ErrDescription, so
        ' re-raising lets errH show that message.
        If Not g_oHome.CheckFileLimit(path, "图片大小", fileSizeLimit) Then
            Err.Raise(g_oHome.ErrNumber, , g_oHome.ErrDescription)
        End If
        Dim bUnProtectBook As Boolean
        ' Events are re-enabled at exit only when this call was the one that disabled them.
        bDisable = DisableEvent()
        '20150616：插入完图片，锁定
        bUnProtectBook = UnProtectBook(False)
        ' If any coordinate is zero, all three are replaced by the active cell, and the active
        ' field is used.
        If sh = 0 Or r = 0 Or c = 0 Then
            '定位到已有单元格
            sh = m_oOperator.GetSheetActived
            r = m_oOperator.GetRowActived
            c = m_oOperator.GetColActived
            fld1 = m_oActF
        Else
            ' An explicit position must resolve to a field; otherwise nothing is inserted.
            If Not CheckCellInFld(sh, r, c, r, c, fld1, Nothing, Nothing, Nothing, Nothing, Nothing) Then
                GoTo errHExit
            End If
        End If

        If fld1 Is Nothing Then
            GoTo errHExit
        End If
        ' Only picture fields accept a picture.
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
        ' Seal fields are passed with the seal flag so they are placed as a seal.
        If fld1.StdType = CESEnum_StdType.stdChapter Then bIsSeal = True

        If m_oOperator.AddPicToBook(sh, r, c, path, sPicName, , bIsSeal, fld1.fld2dBarcodeType) Then
            '获取图片的缩放比例
            m_oOperator.GetPicDim(sh, r, c, nShapLeft, nShapTop)
            If barcodeAtFillId = "" Then
                oPars = New cESParams()
                oPars.SetText(0, "@FldId", m_sKk)
                oPars.SetText(1, "@BarcodeAtFillId", "")
                oPars.SetInt(2, "@IsCodeFill", 0)
                oPars.SetText(3, "@PicName", sPicName)
                ' The title keeps the last backslash, for example "C:\a\b.png" gives "\b.png".
                oPars.SetText(4, "@FormatTitle", Mid(path, InStrRev(path, "\", -1, vbTextCompare)))
                oPars.SetText(5, "@FullPath", path)
                oPars.SetInt(6, "@FldId", fld1.fldId)
                oPars.SetInt(7, "@RowId", sh)
                oPars.SetInt(8, "@ColId", r)
                oPars.SetInt(9, "@MRowId", c)
                oPars.SetInt(10, "@MColId", nShapLeft)
                oPars.SetInt(11, "@MSort", nShapTop)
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
        ' Trigger objects are built from the table that holds the field.
        If Not CheckCellInFld(fld1.sheetId, r, c, r, c, fld1, CESEnum_TabStyle.simple, ch, Nothing, Nothing, Nothing) Then
            Exit Sub
        End If
        '获取绑定Id的单元格对象集合（当触发滑动时，需要把相应的Trigger相关的所有都创建上。
        Call GetTriggerObjs(ch.LocalName, fld1, dicParam, key2, dicParam2, triggerAtFillId, "")
        ' Trigger objects are created from the parameters gathered during decoding.
        CreTriggerObjs(dicParam, key2, dicParam2, triggerAtFillId, True, oRng)
errHExit:
        ' Cleanup errors are ignored so the handler is not entered again.
        On Error Resume Next
        If bDisable Then EnableEvent()
        If bUnProtectBook Then ProtectBook(0)
        Exit Sub

errH:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "XlCaseBook.AddPicture", True)
        ' Resuming clears the error state and runs the same cleanup as a normal exit.
        Resume errHExit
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

        ' Rows are matched on document, field id, row and column; the sheet is not part of the
        ' filter.
        sSql = "select OtherId,AtSheetId,AtRowId,AtColId From TblDocControl Where DocId=@DocId and BaseType=@BaseType and AtRowId=@AtRowId and AtColId=@AtColId"

        oPars = New cESParams
        oPars.SetText(0, "@DocId", m_sKk)
        oPars.SetInt(1, "@BaseType", m_oActF.fldId)
        oPars.SetInt(2, "@AtRowId", atRowId)
        oPars.SetInt(3, "@AtColId", atColId)
        oRs = m_oDbaLocal.ExecQuery(sSql, oPars)
        Using oRs
            If Not oRs.eof Then
                ' A non-empty second column is returned as it is, with no conversion.
                rc25 = oRs.fields(1)
                If rc25 <> "" Then
                Else
                    ' If there is no code, the first column, which holds the file name, is used
                    ' and no conversion is needed.
                    sCode = oRs.fields(2, "")
                    If String.IsNullOrEmpty(sCode) Then
                        sCode = oRs.fields(0) '文件名称
                    Else
                        '需要转换成当前单元格下的Code
                        bNeedConvert = True
                    End If

                    rc25 = g_oEMnew.linkToLocal(m_sKk, RcId, sCode, bNeedConvert)
                    ' linkToLocal reports failure through ErrNumber instead of raising, so the
                    ' error is raised here and the result is "".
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
    Private Sub MakeUpdStackPicsForShareDoc(ByVal updStackPicNames As String)
        Dim params As New cESParams
        DBHelper.SetCol(params, "kk", m_sKk, ESDataTypes.esString, False, Nothing, False, -1)

        ' Several comma-separated names become an IN list with single quotes doubled, so "a,b'c"
        ' gives "('a','b''c')". A single name uses plain equality.
        If updStackPicNames.Contains(",") Then
            DBHelper.SetCol(params, "name", "('" + updStackPicNames.Replace("'", "''").Replace(",", "','") + "')", ESDataTypes.esString, False, " in ", True, -1)
        Else
            DBHelper.SetCol(params, "name", updStackPicNames, ESDataTypes.esString, False, Nothing, False, -1)
        End If

        Dim rs As IESRecordset = m_oDbaLocal.SelectTable("case_pic", "no,rtfId,sh,r,c", params, Nothing, Nothing, Nothing, Nothing)
        Dim rng As New XlRng
        Using rs
            While Not rs.eof
                rng = New XlRng
                rng.SetRng(rs.fieldsInt("r", 1), rs.fieldsInt("c", 1), -1, -1, rs.fieldsInt("sh", 1))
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

    Private Sub MakeUpdStackLinksForShareDoc(ByVal updStackLinkNames As String)
        Dim params As New cESParams
        DBHelper.SetCol(params, "kk", m_sKk, ESDataTypes.esString, False, Nothing, False, -1)
        ' Links always use an IN list, even for one name. The compared key is rtfId_Rn_Cn, for
        ' example "12_3_4".
        Dim tmp As String = "('" + updStackLinkNames.Replace("'", "''").Replace(",", "','") + "')"
        DBHelper.SetCol(params, "[rtfId]||'_'||[Rn]||'_'||[Cn]", tmp, ESDataTypes.esString, False, " in ", True, -1)

        Dim rs As IESRecordset = m_oDbaLocal.SelectTable("case_link", "no,rtfId,sh,r,c", params, Nothing, Nothing, Nothing, Nothing)
        Dim rng As New XlRng
        Using rs
            While Not rs.eof
                rng = New XlRng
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
