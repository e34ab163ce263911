' Places the pictures and hyperlinks recorded for the current case (keyed by m_sKk) into the
' workbook, and works out how far a fill may run in the active table. Show_Pic_ reads the case_pic
' rows still marked state=1, maps each one to its picture field and target cell, adds the picture
' through m_oOperator, and writes the resulting name and size back to the row. It then sets every
' row of the case to state 0, so a later call handles only rows added since. Show_Link_ does the
' same for link rows, and DeleteLinks clears existing links first on a first show.
Option Compare Text
Imports ESCore, ESUtil, ESBarcode
Imports ZXing
Imports ZXing.Common
Imports ESFileUtils
Imports CLDBCommon


Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "变量"
#End Region

#Region "方法"
    Private Function Show_Pic_(Optional ByVal onFstShow As Boolean = False,
                               Optional ByVal removePic As Boolean = False, Optional ByVal needValidSign As Boolean = False,
                               Optional ByVal barcode As Boolean = False,
                               Optional ByVal triggerRule As Boolean = True) As Boolean
        Dim s As String
        Dim picName As String
        Dim iR, iC, iW, iH As Integer
        Dim bHaveThumbnail As Boolean
        Dim iSh As Integer, rtfId As Integer, rowId As String
        Dim hTabs As New Dictionary(Of String, String)
        Dim hBarcodeTabs As New Dictionary(Of String, String)
        Dim tabs As String = ""
        Dim barcodeTabs As String = ""
        Dim fldRng As New XlRng
        Dim params As New cESParams
        Dim rs1 As IESRecordset
        Dim oFld As XlField
        Dim oT As XlTable
        Dim needSetRange As Boolean
        Dim bVisible As Boolean
        Dim sPath As String

        params.SetText(0, "kk", m_sKk, False, False, Nothing)
        ' Only rows with state=1 are loaded. If there are none, control jumps to L1, so cleanup
        ' and rule triggering still run.
        Using rs As IESRecordset = m_oDbaLocal.ExecQuery(
            "select sh,r,c,path,haveThumbnail,thumbnailPath,rtfId,_ROWID_ as rowId from case_pic where kk=? and state=1",
            params, Nothing)
            If rs.eof Then GoTo L1

            ' On a first show of a saved file, existing pictures are removed first so that
            ' re-adding them does not duplicate them.
            If onFstShow And m_oTmpProp.SaveFile Then
                m_oOperator.deletePics()
            End If

            Dim params1 As New cESParams
            picName = ""
            Dim barcodes As New Dictionary(Of String, ESStd2dBarCode)
            Dim paramsPic As New cESParams
            rs1 = Nothing

            Do Until rs.eof
                iSh = rs.fields("sh")
                iR = rs.fields("r")
                iC = rs.fields("c")
                rtfId = rs.fields("rtfId")
                rowId = rs.fields("rowId")
                bHaveThumbnail = rs.fields("haveThumbnail")
                ' A thumbnail, when one exists, is shown instead of the full image.
                If bHaveThumbnail Then
                    sPath = rs.fields("thumbnailPath")
                Else
                    sPath = rs.fields("path")
                End If
                If iR <= 0 Then GoTo continueFor

                If Len(sPath) = 0 Then GoTo continueFor

                ' A zero rtfId means the row has no field id, so the field is found by which
                ' template range on this sheet contains the stored cell.
                If rtfId = 0 Then
                    params1.Clear()
                    params1.SetText(0, "rtId", m_sRtId, False, False, Nothing)
                    params1.SetInt(1, "sh", iSh, False, Nothing)
                    params1.SetInt(2, "r", iR, False, Nothing)
                    params1.SetInt(3, "c", iC, False, Nothing)
                    '只有老模板时才使用此SQL取rtfId,新模板不需要此操作
                    s = "select rtfId from ES_v_rtfs where rtId=? and sheetId=? and ? between RF and RT and ? between CF and CT "
                    rs1 = m_oDbaLocal.ExecQuery(s, params1, Nothing)

                    Using rs1
                        If Not rs1.eof Then
                            rtfId = rs1.fields(0)
                        End If
                    End Using
                End If

                oFld = m_oXlTabs.GetFld(rtfId)

                If oFld Is Nothing Then
                    GoTo continueFor
                End If

                ' Rows whose field is missing or is not a picture field are skipped and left
                ' unchanged apart from the later state reset.
                If oFld.BaseType <> CESEnum_BaseType.xdbPicture Then GoTo continueFor

                needSetRange = False
                oT = oFld.Parent

                ' In vertical tables the picture always sits at the field's own top-left cell.
                ' needSetRange makes the corrected cell get persisted.
                If oT.Style = CESEnum_TabStyle.TABSTYLE_VERT Then

                    '纵表时, 图片信息要以字段的Rng为准
                    If iR <> oFld.Rng.r1 Or iC <> oFld.Rng.c1 Then
                        iR = oFld.Rng.r1
                        iC = oFld.Rng.c1

                        '跟成行的SQL一起用
                        needSetRange = True
                    End If
                ElseIf oT.Style = CESEnum_TabStyle.TABSTYLE_HORZ OrElse
                        oT.Style = CESEnum_TabStyle.TABSTYLE_CHK Then

                    ' The condition groups as barcode OrElse (isSignature AndAlso Not onFstShow).
                    If barcode OrElse oFld.isSignature AndAlso Not onFstShow Then
                        Dim oRtf As ESRtField = m_oTabs.FindFld(rtfId)
                        ' The cell is shifted by the gap between the template field's position and
                        ' the field's current range. For example, Rf=5, r1=7 and iR=10 gives
                        ' 10-(5-7)=12.
                        If oRtf.Rf <> oFld.Rng.r1 OrElse oRtf.Cf <> oFld.Rng.c1 Then
                            iR = iR - (oRtf.Rf - oFld.Rng.r1)
                            iC = iC - (oRtf.Cf - oFld.Rng.c1)

                            '跟成行的SQL一起用
                            needSetRange = True
                        End If
                    End If

                End If

                '加载数据时验证签章
                If needValidSign AndAlso oFld.StdType = CESEnum_StdType.xdbSign AndAlso Not ValidSign_("F" & oFld.fldId.ToString()) Then

                    Call Me.ShowDataOnFlds("T" & CType(oT.TabId, String) & ":F" & oFld.fldId.ToString(), True, False)
                    GoTo continueFor
                End If

                If iR = 0 Then GoTo continueFor

                '加载数据时解析条码
                If Not onFstShow AndAlso Me.CheckDecodeFld(oFld) Then
                    If Not Me.DecodeBarcode(sPath, iR, iC, oFld, barcodes, hTabs, tabs, hBarcodeTabs, barcodeTabs, "") Then
                        GoTo continueFor
                    End If

                    If fldRng.r1 = 0 Then
                        fldRng.SetRng(iR, iC, -1, -1, oFld.sheetId)
                    ElseIf oFld.sheetId = fldRng.sheetIdx Then
                        With fldRng
                            .r1 = ModESClient.Min(.r1, iR)
                            .c1 = ModESClient.Min(.c1, iC)
                            .r2 = ModESClient.Max(.r2, iR)
                            .c2 = ModESClient.Max(.c2, iC)
                        End With
                    End If
                End If

                bVisible = CheckFldVisible(rtfId)

                Dim needCompress As Boolean = False
                ' Only fields of the Excel standard type request compression.
                If oFld.StdType = CESEnum_StdType.xdbExcel Then
                    needCompress = True
                End If

                ' FileChange runs only after a first show, but a file watch is registered on every
                ' pass.
                If Not onFstShow Then
                    FileChange(oFld, iSh, iR, iC, sPath, "")
                End If
                AddFileWatch(oFld, sPath)

                ' The return value is ignored. picName, iW and iH are written to the row in
                ' whatever state they hold after this call.
                If m_oOperator.AddPicture(iSh, iR, iC, sPath, picName, bVisible, needCompress, oFld.fld2dBarcodeType,
                                          Not (oFld.StdType = CESEnum_StdType.xdbSign), iW, iH) Then

                End If

                If removePic Then
                    m_oClearFiles.Add(sPath)
                End If

                s = "update case_pic set name=?,w=?,h=?"
                If needSetRange Then
                    ' The corrected row and column are concatenated into the SQL text rather than
                    ' passed as parameters. They are integers.
                    s &= ",r = " & iR & ",c = " & iC
                End If

                s &= " where kk=? and rowid=?"
                paramsPic.Clear()
                paramsPic.SetText(0, "name", picName, False, False, Nothing)
                paramsPic.SetInt(1, "w", iW, False, Nothing)
                paramsPic.SetInt(2, "h", iH, False, Nothing)
                paramsPic.SetText(3, "kk", m_sKk, False, False, Nothing)
                paramsPic.SetText(4, "ROWID", rowId, False, False, Nothing)
                m_oDbaLocal.ExecSql(s, paramsPic, Nothing, False, Nothing)
continueFor:
                rs.movenext()
            Loop
        End Using
L1:
        ' This removes rows that can never be placed: those with no row, or with neither a path
        ' nor a thumbnail path.
        s = "delete from case_pic where kk = ? and state = 1 and (r = 0 or (path = '' and thumbnailPath = ''))"
        m_oDbaLocal.ExecSql(s, params, Nothing, False, Nothing)

        ' Marking every row of the case as state 0 is what limits the next Show_Pic_ call to newly
        ' inserted rows.
        s = "update case_pic set state=0 where kk=?"
        m_oDbaLocal.ExecSql(s, params, Nothing, False, Nothing)

        If triggerRule Then
            ' The tables and barcode tables gathered while decoding, together with fldRng, drive
            ' rule triggering. With no rows, these collections are empty.
            CreTriggerObjs(hTabs, tabs, hBarcodeTabs, barcodeTabs, True, fldRng, True)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True when no fields are hidden. Otherwise it looks up rtfId, wrapped in delimiter
    ''' constants, inside the hidden-field list, which is wrapped the same way, so that one id
    ''' cannot match part of a longer id.
    ''' </summary>
    Private Function CheckFldVisible(ByVal rtfId As Integer) As Boolean
        If Len(m_sHiddenFlds) = 0 Then
            Return True
        Else
            Return InStr(1, ESSQL60197 & m_sHiddenFlds & ESSQL60198, ESSQL60199 & rtfId & ESSQL60200, CompareMethod.Text) <= 0
        End If
    End Function
    ''' <summary>
    ''' Tables and fields are 1-based. Each link field's links are removed over its whole range on
    ''' its table's sheet.
    ''' </summary>
    Private Sub DeleteLinks()
        For i As Integer = 1 To m_oXlTabs.Count()
            Dim yTab As XlTable = m_oXlTabs.Item(i)
            Dim iSh As Integer = yTab.SheetId
            For k As Integer = 1 To yTab.FieldNum
                With yTab.Item(k)
                    If .BaseType = CESEnum_BaseType.Link Then
                        Dim rng As XlRng = .Rng
                        Call m_oOperator.DeleteLinks(iSh, rng.r1, rng.c1, rng.r2, rng.c2)
                    End If
                End With
            Next
        Next
    End Sub
    Public Sub DeletePic(ByVal sName As String, ByVal iSh As Integer, ByVal iR As Integer, ByVal iC As Integer)
        ' The copy is removed through the global operator. The matching row is then deleted by
        ' case, picture name, sheet, row and column.
        Call g_oOperator.DeleteCopyPic(sName, iSh, iR, iC)
        Dim sSQL As String = ESSQL60314

        Dim oSelect As New cESParams
        oSelect.SetText(0, ESSQL60315, m_sKk)
        oSelect.SetText(1, ESSQL60316, sName)
        oSelect.SetInt(2, ESSQL60317, iSh)
        oSelect.SetInt(3, ESSQL60318, iR)
        oSelect.SetInt(4, ESSQL60319, iC)
        m_oDbaLocal.ExecSql(sSQL, oSelect)
    End Sub

    Private Function Show_Link_(Optional ByVal onFstShow As Boolean = False, Optional ByVal linkFile As Boolean = False) As Boolean
        Dim sSQL As String
        Dim oParam As New cESParams
        oParam.SetText(0, ESSQL60320, m_sKk)
        ' Columns are read by position: 0-2 give sheet, row and column, 4 the path, 5 the text, 6
        ' the link kind, and 7 the field id.
        Dim rs As IESRecordset = m_oDbaLocal.ExecQuery(ESSQL60321, oParam)

        Using rs
            If Not rs.eof Then
                If onFstShow And m_oTmpProp.SaveFile Then
                    Call DeleteLinks()          '先清除超链接
                End If
                Dim dtmp As New Dictionary(Of String, Integer)
                Do Until rs.eof
                    Dim iSh As Integer = rs.fields(0), iR As Integer = rs.fields(1), iC As Integer = rs.fields(2)
                    If iR Then
                        Dim sPath As String = rs.fields(4), sText As String = rs.fields(5)
                        ' For links of kind "text", the display text also serves as the link
                        ' target.
                        If rs.fields(6) = "text" Then
                            sPath = sText
                        End If
                        Dim rtfFld As Integer = rs.fields(7)
                        Dim fld As XlField = m_oXlTabs.GetFld(rtfFld)
                        If fld Is Nothing Then
                            GoTo ContinueDo
                        Else
                            ' Rows are skipped unless their field is a link field or a URL field.
                            If Not fld.BaseType = CESEnum_BaseType.Link And Not fld.isUrl Then
                                GoTo ContinueDo
                            End If
                        End If
                        Dim yTab As XlTable = fld.Parent
                        '当超链接为普通表时，自动定位第一个单元格
                        If yTab.Style = CESEnum_TabStyle.simple Then
                            iR = fld.Rng.r1
                            iC = fld.Rng.c1
                        End If
                        If iR Then
                            ' In read-only mode each sheet first gets one AddLinks call on cell
                            ' 1,1. dtmp makes sure this happens only once per sheet.
                            If m_bReadOnly AndAlso Not dtmp.ContainsKey(iSh) Then
                                Call m_oOperator.AddLinks(iSh, 1, 1, 1, 1, False, True)
                                dtmp.Add(iSh, 0)
                            End If
                            '为报表打开的超链接
                            Call m_oOperator.AddLinks(iSh, iR, iC, sPath, sText, linkFile)
                        End If
                    End If
ContinueDo:
                    rs.MoveNext()
                Loop
            End If
        End Using

        ' Both statements run with the case key even when no link rows were found.
        sSQL = ESSQL60322
        m_oDbaLocal.ExecSql(sSQL, oParam)
        sSQL = ESSQL60323
        m_oDbaLocal.ExecSql(sSQL, oParam)
        Return True
    End Function
#End Region

    ''' <summary>
    ''' 获得某个操作能填充的最大值
    ''' </summary>
    ''' <param name="fillDirect">
    ''' 向右填充时:
    '''     命令行扩展------------------不允许(-1)
    '''     非扩展:  fillMaxNum=RecNum-vcn+1----可以
    ''' 向下填充时
    '''     命令行扩展------------------允许扩展
    '''     非扩展，允许扩展向右扩展----直接调用fill非扩展,允许(-1)
    '''     非扩展，ecp命令行非向右扩展
    ''' </param>
    ''' <remarks></remarks>
    Public Function GetMaxFillNum(Optional ByVal fillDirect As CesEnum_FillDirect = CesEnum_FillDirect.fdNone) As Integer
        ' GetRnCn_ gives the active cell's record position within the active table: vrn for the
        ' row and vcn for the column.
        Dim vcn As Integer, vrn As Integer
        Dim f As XlField = m_oActF
        Dim t As XlTable = m_oActT
        GetRnCn_(f, t.Style, ActiveRng.r1, ActiveRng.c1, vrn, vcn)

        ' The condition groups as (ESNr without downward extension) OrElse (ESNc without rightward
        ' extension). A fixed table allows filling up to its last record. For example, RecNum=10
        ' and vrn=3 give 8.
        If t.Style = CESEnum_TabStyle.ESNr _
            AndAlso t.ExtDownward = False _
            OrElse t.Style = CESEnum_TabStyle.ESNc AndAlso t.ExtRightward = False Then
            GetMaxFillNum = t.RecNum - vrn + 1
        Else
            If t.Style = CESEnum_TabStyle.ESNrc Then
                If fillDirect = CesEnum_FillDirect.fdRight AndAlso t.ExtRightward = False Then
                    '检查是否到达右边界的限制
                    GetMaxFillNum = (t.Rng.c2 - t.Rng.c1 + 1) - vcn + 1
                ElseIf fillDirect = CesEnum_FillDirect.fdNone AndAlso t.ExtDownward = False Then
                    '向下扩展的命令行，不可以使用
                    GetMaxFillNum = (t.Rng.r2 - t.Rng.r1 + 1) - vrn + 1
                Else
                    ' A result of -1 means no limit is computed, either because the table can
                    ' extend or because the style or direction is not handled.
                    GetMaxFillNum = -1
                End If
            Else
                GetMaxFillNum = -1
            End If
        End If
    End Function
End Class
