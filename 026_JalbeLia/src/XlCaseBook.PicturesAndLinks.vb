' Restores the saved cell formats, pictures and hyperlinks of a case workbook from local database
' tables filtered by m_sKk, then deletes or resets those rows. Each Show routine reads its rows
' and resolves each one to a field through m_oXlTabs.GetFld. It can move the stored row and column
' to the field's top-left cell, then has m_oOperator apply the result to the sheet. On first show
' of a saved file, existing pictures or links are cleared before anything is added. Show_Pic_ also
' decodes barcodes into shared dictionaries and a bounding range, then hands them to
' CreTriggerObjs once after the loop.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ADODB
Imports CLDBCommon
Imports EsBarcode
Imports ObtaTor

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Applies each stored format row for m_sKk through setFldFormat, then deletes all case_format
    ''' rows for that key, so each format is applied once. It returns True on every path.
    ''' </summary>
    Private Function Show_Format_(Optional ByVal onFstShow As Boolean = False) As Boolean

        Dim params As New cESParams
        Dim s As String
        Dim r As Integer, c As Integer, iSh As Integer
        Dim rtfId As Integer

        Dim oFld As XlField
        Dim oT As XlTable

        params.SetText(0, "kk", m_sKk, False, False, Nothing)
        Using rs As IESRecordset = m_oDbaLocal.ExecQuery("select sh,r,c,data,rtfId,_ROWID_ as rowId from case_format where kk=?",
                                                         params, Nothing)
            ' With no rows the function returns at once and nothing is deleted.
            If rs.eof Then Return True

            If onFstShow And m_oTmpProp.SaveFile Then

            End If

            Do Until rs.eof
                iSh = rs.fields("sh")
                r = rs.fields("r")
                c = rs.fields("c")
                rtfId = rs.fields("rtfId")
                s = rs.fields("Data")

                ' Rows with rtfId 0 or empty Data fall into empty branches, so the delete after
                ' the loop is the only thing that happens to them.
                If rtfId = 0 Then

                ElseIf s = "" Then

                Else
                    '获取表间附件字段
                    oFld = m_oXlTabs.GetFld(rtfId)
                    ' Rows whose field is not found are skipped, but the final delete still
                    ' removes them.
                    If oFld Is Nothing Then GoTo ContinueFor

                    ' On first show, a vertical-style table ignores the stored position and uses
                    ' the field's top-left cell. For example, stored (12,5) becomes (3,2) when the
                    ' field Rng starts at row 3, column 2.
                    If onFstShow Then
                        oT = oFld.Parent
                        If oT.Style = CESEnum_TabStyle.TABSTYLE_VERT Then
                            r = oFld.Rng.r1
                            c = oFld.Rng.c1
                        End If
                    End If

                    If m_oOperator.setFldFormat(iSh, r, c, s) Then

                    End If
                End If

ContinueFor:
                rs.movenext()
            Loop

            ' The delete reuses params, so only rows for this kk are removed.
            m_oDbaLocal.DeleteTable("case_format", params, Nothing, Nothing, Nothing)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Public entry point that forwards onFstShow to Show_Pic_ together with fixed flag values.
    ''' </summary>
    Public Function ShowPic(Optional ByVal onFstShow As Boolean = False) As Boolean
        Return Show_Pic_(onFstShow, False, False, False, True)
    End Function

    ''' <summary>
    ''' Shows each stored picture on its field and may decode it as a barcode. It then writes the
    ''' barcode text and the two integers filled by InsPicture back to the database. The collected
    ''' decode results go to CreTriggerObjs once, after the loop.
    ''' </summary>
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
                ' Clearing first keeps pictures already saved in the file from being shown twice.
                If onFstShow And m_oTmpProp.SaveFile Then
                    Call m_oOperator.ClearOutPic()
                End If
                Dim objParam As New cESParams
                Dim sBarcodeText As String = ""
                ' dStds2d, dRepeat, dTmp, sRG and sErrMsg build up across all rows through
                ' DecodeBarcode and are consumed together by CreTriggerObjs.
                Dim dStds2d As New Dictionary(Of String, ESStd2dBarCode)
                Dim objStd2param As New cESParams
                Dim rs2 As IESRecordset = Nothing

                Do Until rs.eof
                    Dim iSh As Integer = rs.fields(0), iR As Integer = rs.fields(1), iC As Integer = rs.fields(2), iPath As Integer = rs.fields(3), sRTFIdIndex As String = rs.fields("sPath")
                    Dim bVisible As Boolean = rs.fields("state")
                    Dim sPath As String
                    ' The state column decides whether sPath comes from sBarcodeText (true) or
                    ' oldText (false).
                    If bVisible Then
                        sPath = rs.fields("sBarcodeText")
                    Else
                        sPath = rs.fields("oldText")
                    End If

                    ' Len(sPath) is converted to Boolean, so rows with an empty path or a row of 0
                    ' or less are skipped.
                    If iR > 0 AndAlso Len(sPath) Then
                        ' When the row carries no field id, a second query by m_sRtId, sheet, row
                        ' and column supplies one. If that query returns no row, iPath stays 0 and
                        ' is passed to GetFld unchanged.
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
                            GoTo ContinueDo
                        End If
                        ' Only fields with BaseType PicO are shown; rows for other fields are
                        ' passed over without any update.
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
                            ' When needValidSign is set, a Sign field that fails ValidSign_ gets
                            ' ShowDataOnFlds instead of its picture, and its row is not updated.
                            If needValidSign AndAlso tabfld.StdType = CESEnum_StdType.Sign AndAlso Not ValidSign_("v1-sign-" & tabfld.fldId.ToString) Then
                                ShowDataOnFlds("m" & yTab.TabId & "f" & tabfld.fldId.ToString, True, False)
                            Else
                                ' The Integer is tested as a Boolean, so a zero row taken from the
                                ' field's r1 skips the picture.
                                If iR Then
                                    ' Barcodes are decoded only outside the first show. A failed
                                    ' decode skips the whole row, so no picture is shown and no
                                    ' update is made.
                                    If onFstShow = False AndAlso CheckDecodeFld(tabfld) Then
                                        If Not DecodeBarcode(sPath, iR, iC, tabfld, dStds2d, dRepeat, sRG, dTmp, sErrMsg, "") Then
                                            GoTo ContinueDo
                                        End If
                                        ' The first decoded cell starts rngPic. Later cells on the
                                        ' same sheet lower r1 and c1 and raise r2 and c2, so cells
                                        ' (5,3) then (8,2) leave r1 5 and c1 2. Cells on other
                                        ' sheets are not added.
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

                                    ' With removePic set, the path is queued in m_oClearFiles for
                                    ' later cleanup.
                                    If removePic Then
                                        m_oClearFiles.Add(sPath)
                                    End If
                                    ' The update below stores whatever iYse and iXva hold after
                                    ' this call; both are declared outside the loop.
                                    Call m_oOperator.InsPicture(iSh, iR, iC, iYse, iXva)
                                    ' The update is built from constants. The position part is
                                    ' appended only when bChanged is set, and the row is matched
                                    ' by m_sKk and the sPath column value in sRTFIdIndex.
                                    sSQL = ESSQL60173
                                    If bChanged Then
                                        sSQL &= ESSQL60174 & iR & ESSQL60175 & iC
                                    End If
                                    sSQL &= ESSQL60176
                                    objStd2param.Clear()
                                    objStd2param.SetText(0, ESSQL60178, sBarcodeText)
                                    objStd2param.SetInt(1, ESSQL60179, iYse)
                                    objStd2param.SetInt(2, ESSQL60180, iXva)
                                    objStd2param.SetText(3, ESSQL60181, m_sKk)
                                    objStd2param.SetText(4, ESSQL60182, sRTFIdIndex)
                                    m_oDbaLocal.ExecSql(sSQL, objStd2param)
                                End If
                            End If
                        End If
                    End If
ContinueDo:
                    rs.MoveNext()
                Loop
            End If
        End Using
        ' These two statements run with oParam (m_sKk) even when the query returned no rows.
        sSQL = ESSQL60183
        m_oDbaLocal.ExecSql(sSQL, oParam)
        sSQL = ESSQL60205
        m_oDbaLocal.ExecSql(sSQL, oParam)
        ' When no barcode was decoded, rngPic still has r1 0 when it is passed here.
        Call CreTriggerObjs(dRepeat, sRG, dTmp, sErrMsg, True, rngPic)
        Return True
    End Function

    '是否显示字段上的图片
    Private Function CheckFldVisible(ByVal rtfId As Integer) As Boolean
        If Len(m_sHiddenFlds) = 0 Then
            Return True
        End If

        Return InStr(1, "," & m_sHiddenFlds & ",", "," & rtfId & ",") <= 0
    End Function

    ''' <summary>
    ''' Removes hyperlinks over the full range of every xdbLink field in every table, on that
    ''' table's sheet. Show_Link_ calls it before re-adding links on first show.
    ''' </summary>
    Private Sub DeleteLinks()
        Dim iSh As Integer
        Dim oFld As XlField
        Dim oT As XlTable
        Dim rng As XlRng
        For Each oT In m_oXlTabs
            iSh = oT.SheetId
            For Each oFld In oT
                If oFld.BaseType = CESEnum_BaseType.xdbLink Then
                    rng = oFld.Rng
                    m_oOperator.deleteLinks(iSh, rng.r1, rng.c1, rng.r2, rng.c2)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Removes the picture through the global g_oOperator rather than m_oOperator, then deletes the
    ''' matching case_pic row by kk, name, sheet, row and column. Both steps always run.
    ''' </summary>
    Public Sub DeletePic(ByVal sName As String, ByVal iSh As Integer, ByVal iR As Integer, ByVal iC As Integer)
        modESXlMain.g_oOperator.deletePic(sName, iSh, iR, iC)

        Dim s As String
        Dim params As cESParams
        s = "delete from case_pic where kk=? and name=? and sh=? and r = ? and c = ?"

        params = New cESParams
        params.SetText(0, "kk", m_sKk, False, False, Nothing)
        params.SetText(1, "name", sName, False, False, Nothing)
        params.SetInt(2, "sh", iSh, False, Nothing)
        params.SetInt(3, "r", iR, False, Nothing)
        params.SetInt(4, "c", iC, False, Nothing)
        m_oDbaLocal.ExecSql(s, params, Nothing, False, Nothing)
    End Sub

    ''' <summary>
    ''' Places every link with state 1 for m_sKk, deletes state-1 rows that have row 0 or an empty
    ''' path, then sets all rows for the key to state 0, so each link is placed once until it is
    ''' marked again.
    ''' </summary>
    Private Function Show_Link_(Optional ByVal onFstShow As Boolean = False, Optional ByVal linkFile As Boolean = False) As Boolean
        Dim s As String
        Dim iR, iC As Integer, iSh As Integer
        Dim sPath As String, sDisplay As String
        Dim rtfId As Integer

        Dim params = New cESParams
        Dim oFld As XlField
        Dim oT As XlTable
        params.SetText(0, "kk", m_sKk, False, False, Nothing)
        Using rs As IESRecordset = m_oDbaLocal.ExecQuery(
            "select * from case_link where kk=? and state = 1",
            params, Nothing)
            ' An empty result jumps straight to the cleanup statements.
            If rs.eof Then GoTo label

            If onFstShow And m_oTmpProp.SaveFile Then
                Call DeleteLinks()
            End If

            Dim dictProtected = New Dictionary(Of String, Integer)
            Do Until rs.eof
                iSh = rs.fields("sh")
                iR = rs.fields("r")
                iC = rs.fields("c")
                If iR = 0 Then GoTo ContinueFor
                sPath = rs.fields("path")
                sDisplay = rs.fields("display")
                ' For url rows the display text replaces the stored path as the link target.
                If rs.fields("type") = "url" Then
                    sPath = sDisplay
                End If

                rtfId = rs.fields("rtfId")

                oFld = m_oXlTabs.GetFld(rtfId)

                If oFld Is Nothing Then
                    GoTo ContinueFor
                End If

                ' Rows whose field is neither xdbLink nor a URL field are skipped. Vertical tables
                ' use the field's top-left cell.
                If oFld.BaseType <> CESEnum_BaseType.xdbLink And Not oFld.isUrl Then
                    GoTo ContinueFor
                Else
                    oT = oFld.Parent
                    If oT.Style = CESEnum_TabStyle.TABSTYLE_VERT Then
                        iR = oFld.Rng.r1
                        iC = oFld.Rng.c1
                    End If
                End If

                ' Checked again because the field's r1 may have replaced the stored row.
                If iR = 0 Then
                    GoTo ContinueFor
                End If

                ' In read-only mode SetRngLocked is called on row 1, column 1 of the sheet, and
                ' dictProtected records the sheet so the call is meant to run once per sheet.
                If m_bReadOnly AndAlso Not dictProtected.ContainsKey(iSh) Then
                    m_oOperator.SetRngLocked(iSh, 1, 1, 1, 1, False, True, CESEnum_SetPromptStyleType.PROMPTSTYLE_None)
                    dictProtected.Add(iSh, 0)
                End If

                AddFileWatch(oFld, sPath)
                ' When the book, the worksheet or the field is locked, PROMPTSTYLE_None is passed
                ' explicitly; otherwise AddLink is called without that argument.
                If m_bReadOnly OrElse m_bWiIsReadOnly OrElse oFld.isLock Then
                    m_oOperator.AddLink(iSh, iR, iC, sPath, sDisplay,
                                                        linkFile, False, 0, 0, CESEnum_SetPromptStyleType.PROMPTSTYLE_None)
                Else
                    m_oOperator.AddLink(iSh, iR, iC, sPath, sDisplay,
                                                        linkFile, False, 0, 0)
                End If

ContinueFor:
                rs.movenext()
            Loop
        End Using
label:
        ' The delete must run before the update, because the update clears state 1 and the
        ' delete's filter would then match nothing.
        s = "delete from case_link where kk=? and state = 1 and (r = 0 or path = '')"
        m_oDbaLocal.ExecSql(s, params, Nothing, False, Nothing)

        s = "update case_link set state = 0 where kk=?"
        m_oDbaLocal.ExecSql(s, params, Nothing, False, Nothing)

        Return True
    End Function







End Class
