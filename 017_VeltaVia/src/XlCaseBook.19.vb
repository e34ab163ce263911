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
    Private Function Show_Pic_(Optional ByVal onFstShow As Boolean = False, Optional ByVal removePic As Boolean = False, Optional ByVal needValidSign As Boolean = False) As Boolean
        Dim sSQL As String, iYse As Integer, iXva As Integer
        Dim dRepeat As New Dictionary(Of String, String)
        Dim dTmp As New Dictionary(Of String, String)
        Dim sRG As String = "", sErrMsg As String = ""
        Dim rngPic As New XlRng
        Dim oParam As New cESParams
        oParam.SetText(0, ESSQL60165, m_sKk)
        Dim rs As IESRecordset = m_oDbaLocal.ExecQuery(ESSQL60167, oParam)
        Using rs
            If Not rs.eof Then
                ' On a first show with SaveFile set, existing pictures are cleared before they are
                ' placed again. This happens only when cached rows exist.
                If onFstShow And m_oTmpProp.SaveFile Then
                    Call m_oOperator.ClearOutPic()
                End If
                Dim objParam As New cESParams
                Dim sBarcodeText As String = ""
                Dim dStds2d As New Dictionary(Of String, ESStd2dBarCode)
                Dim objStd2param As New cESParams
                Dim rs2 As IESRecordset = Nothing

                Do Until rs.eof
                    Dim iSh As Integer = rs.fields(0), iR As Integer = rs.fields(1), iC As Integer = rs.fields(2), iPath As Integer = rs.fields(3), sRTFIdIndex As String = rs.fields("sPath")
                    Dim bVisible As Boolean = rs.fields("state")
                    Dim sPath As String
                    ' Visible rows show the current barcode text, and hidden rows show the old
                    ' text.
                    If bVisible Then
                        sPath = rs.fields("sBarcodeText")
                    Else
                        sPath = rs.fields("oldText")
                    End If

                    ' Rows with row 0 or an empty path are skipped.
                    If iR > 0 AndAlso Len(sPath) Then
                        ' A path id of 0 is looked up by sheet, row and column. It stays 0 when no
                        ' row matches.
                        If iPath = 0 Then
                            objParam.Clear()
                            objParam.SetText(0, ESSQL60168, m_sRtId)
                            objParam.SetInt(1, ESSQL60169, iSh)
                            objParam.SetInt(2, ESSQL60170, iR)
                            objParam.SetInt(3, ESSQL60171, iC)

                            sSQL = ESSQL60172
                            rs2 = m_oDbaLocal.ExecQuery(sSQL, objParam)
                            Using rs2
                                If Not rs2.eof Then
                                    iPath = rs2.fields(0)
                                End If
                            End Using
                        End If
                        Dim tabfld As XlField = m_oXlTabs.GetFld(iPath)
                        If tabfld Is Nothing Then
                            ' Jumping to ContinueDo still reaches MoveNext, so skipped rows do not
                            ' stall the loop.
                            GoTo ContinueDo
                        End If
                        If tabfld.BaseType = CESEnum_BaseType.PicO Then
                            '现普通表
                            Dim bChanged As Boolean = False
                            Dim yTab As XlTable = tabfld.Parent
                            '普通表自动获取定位单元格
                            If yTab.Style = CESEnum_TabStyle.simple AndAlso (Not iR = tabfld.Rng.r1 Or Not iC = tabfld.Rng.c1) Then
                                iR = tabfld.Rng.r1
                                iC = tabfld.Rng.c1
                                bChanged = True
                            End If
                            ' A signature that fails validation is not placed. Its table's field
                            ' data is shown instead.
                            If needValidSign AndAlso tabfld.StdType = CESEnum_StdType.Sign AndAlso Not ValidSign_("v1-sign-" & tabfld.fldId.ToString) Then
                                ShowDataOnFlds("m" & yTab.TabId & "f" & tabfld.fldId.ToString, True, False)
                            Else
                                If iR Then
                                    ' Barcodes are decoded only on later shows, never on the
                                    ' first. Only decoded cells widen rngPic, which later goes to
                                    ' CreTriggerObjs.
                                    If onFstShow = False AndAlso CheckDecodeFld(tabfld) Then
                                        If Not DecodeBarcode(sPath, iR, iC, tabfld, dStds2d, dRepeat, sRG, dTmp, sErrMsg, "") Then
                                            GoTo ContinueDo
                                        End If
                                        ' rngPic grows to cover every decoded cell on the first
                                        ' sheet seen. Cells on other sheets do not extend it.
                                        ' After (3,2) and then (5,7), r1 and c1 stay 3 and 2, and
                                        ' r2 and c2 become at least 5 and 7.
                                        If rngPic.r1 = 0 Then
                                            rngPic.SetRng(iR, iC, , , tabfld.sheetId)
                                        ElseIf tabfld.sheetId = rngPic.sheetIdx Then
                                            With rngPic
                                                .r1 = Min(.r1, iR)
                                                .c1 = Min(.c1, iC)
                                                .r2 = Max(.r2, iR)
                                                .c2 = Max(.c2, iC)
                                            End With
                                        End If
                                    End If
                                    '插入图片
                                    Dim bVisible1 As Boolean = CheckFldVisible(iPath)
                                    Dim bIsStamp As Boolean = False
                                    If tabfld.StdType = CESEnum_StdType.Stamp Then
                                        bIsStamp = True
                                    End If
                                    Call m_oOperator.ShowPicBase(iSh, iR, iC, sPath, sBarcodeText, bVisible1, bIsStamp, tabfld.fld2dBarcodeType)

                                    ' With removePic set, the path is queued in m_oClearFiles.
                                    If removePic Then
                                        m_oClearFiles.Add(sPath)
                                    End If
                                    ' iYse and iXva are written to the cache as they stand after
                                    ' this call.
                                    Call m_oOperator.InsPicture(iSh, iR, iC, iYse, iXva)
                                    sSQL = ESSQL60173
                                    If bChanged Then
                                        sSQL &= ESSQL60174 & iR & ESSQL60175 & iC
                                    End If
                                    sSQL &= ESSQL60176
                                    objStd2param.SetText(0, ESSQL60178, sBarcodeText)
                                    objStd2param.SetInt(1, ESSQL60179, iYse)
                                    objStd2param.SetInt(2, ESSQL60180, iXva)
                                    objStd2param.SetText(3, ESSQL60181, m_sKk)
                                    objStd2param.SetText(4, ESSQL60182, sRTFIdIndex)
                                End If
                            End If
                        End If
                    End If
ContinueDo:
                    rs.MoveNext()
                Loop
                m_oDbaLocal.ExecSql(sSQL, objStd2param)
            End If
        End Using
        ' These statements run even when no cached rows were found.
        sSQL = ESSQL60183
        m_oDbaLocal.ExecSql(sSQL, oParam)
        sSQL = ESSQL60205
        m_oDbaLocal.ExecSql(sSQL, oParam)
        Call CreTriggerObjs(dRepeat, sRG, dTmp, sErrMsg, True, rngPic)
        Return True
    End Function

    Private Function CheckFldVisible(ByVal rtfId As Integer) As Boolean
        ' An empty hidden list means every field is visible.
        If Len(m_sHiddenFlds) = 0 Then
            Return True
        Else
            ' The field is hidden when its wrapped id is found in the hidden list. The search
            ' ignores case.
            Return InStr(1, ESSQL60197 & m_sHiddenFlds & ESSQL60198, ESSQL60199 & rtfId & ESSQL60200, CompareMethod.Text) <= 0
        End If
    End Function
    Private Sub DeleteLinks()
        ' Tables and fields are indexed from 1.
        For i As Integer = 1 To m_oXlTabs.Count()
            Dim yTab As XlTable = m_oXlTabs.Item(i)
            Dim iSh As Integer = yTab.SheetId
            For k As Integer = 1 To yTab.FieldNum
                With yTab.Item(k)
                    If .BaseType = CESEnum_BaseType.Link Then
                        Dim rng As XlRng = .Rng
                        ' Links are removed over the whole r1..r2, c1..c2 range of each Link
                        ' field.
                        Call m_oOperator.DeleteLinks(iSh, rng.r1, rng.c1, rng.r2, rng.c2)
                    End If
                End With
            Next
        Next
    End Sub
    Public Sub DeletePic(ByVal sName As String, ByVal iSh As Integer, ByVal iR As Integer, ByVal iC As Integer)
        ' The sheet copy is removed first. Then the cache row matching the key, name, sheet, row
        ' and column is deleted.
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
        Dim rs As IESRecordset = m_oDbaLocal.ExecQuery(ESSQL60321, oParam)

        Using rs
            If Not rs.eof Then
                ' On a first show with SaveFile set, existing links are cleared before they are
                ' placed again.
                If onFstShow And m_oTmpProp.SaveFile Then
                    Call DeleteLinks()          '先清除超链接
                End If
                Dim dtmp As New Dictionary(Of String, Integer)
                Do Until rs.eof
                    Dim iSh As Integer = rs.fields(0), iR As Integer = rs.fields(1), iC As Integer = rs.fields(2)
                    If iR Then
                        Dim sPath As String = rs.fields(4), sText As String = rs.fields(5)
                        ' Under Option Compare Text this test ignores case. For text links the
                        ' text itself becomes the target.
                        If rs.fields(6) = "text" Then
                            sPath = sText
                        End If
                        Dim rtfFld As Integer = rs.fields(7)
                        Dim fld As XlField = m_oXlTabs.GetFld(rtfFld)
                        If fld Is Nothing Then
                            GoTo ContinueDo
                        Else
                            ' Only Link fields and URL fields are placed.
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
                        ' This is checked again because the field's first row may replace the
                        ' cached row.
                        If iR Then
                            ' In read-only mode, each sheet gets one extra AddLinks call before
                            ' its first link. dtmp records the sheets already handled.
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

        ' These statements run even when no cached rows were found.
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
        Dim vcn As Integer, vrn As Integer
        Dim f As XlField = m_oActF
        Dim t As XlTable = m_oActT
        GetRnCn_(f, t.Style, ActiveRng.r1, ActiveRng.c1, vrn, vcn)

        ' AndAlso binds tighter than OrElse, so this reads (ESNr and not extending down) or (ESNc
        ' and not extending right).
        If t.Style = CESEnum_TabStyle.ESNr _
            AndAlso t.ExtDownward = False _
            OrElse t.Style = CESEnum_TabStyle.ESNc AndAlso t.ExtRightward = False Then
            ' Slots left from the active record to the end. Example: RecNum 10, active record 4
            ' gives 7.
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
                    ' -1 means no limit, because the table can extend in that direction.
                    GetMaxFillNum = -1
                End If
            Else
                GetMaxFillNum = -1
            End If
        End If
    End Function
End Class
