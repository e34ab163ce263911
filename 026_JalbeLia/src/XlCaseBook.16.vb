Imports System.IO
Imports System.Runtime.InteropServices
Imports ADODB
Imports CLDBCommon
Imports EsBarcode
Imports ObtaTor

Partial Friend Class XlCaseBook
    Inherits XlBook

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
            If rs.eof Then Return True

            If onFstShow And m_oTmpProp.SaveFile Then

            End If

            Do Until rs.eof
                iSh = rs.fields("sh")
                r = rs.fields("r")
                c = rs.fields("c")
                rtfId = rs.fields("rtfId")
                s = rs.fields("Data")

                If rtfId = 0 Then

                ElseIf s = "" Then

                Else
                    '获取表间附件字段
                    oFld = m_oXlTabs.GetFld(rtfId)
                    If oFld Is Nothing Then GoTo ContinueFor

                    If onFstShow Then
                        oT = oFld.Parent
                        ' On the first show of a vertical table, the field range overrides the
                        ' stored cell.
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

            ' Formats are applied once; all rows for this case are then removed. The early return
            ' above leaves an empty table untouched.
            m_oDbaLocal.DeleteTable("case_format", params, Nothing, Nothing, Nothing)
        End Using
        Return True
    End Function

    Public Function ShowPic(Optional ByVal onFstShow As Boolean = False) As Boolean
        Return Show_Pic_(onFstShow, False, False, False, True)
    End Function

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
        Using rs As IESRecordset = m_oDbaLocal.ExecQuery(
            "select sh,r,c,path,haveThumbnail,thumbnailPath,rtfId,_ROWID_ as rowId from case_pic where kk=? and state=1",
            params, Nothing)
            If rs.eof Then GoTo L1

            ' On the first show of a saved file, pictures already on the sheet are removed first
            ' so they are not drawn twice.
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
                ' A thumbnail, when present, is shown instead of the full file.
                bHaveThumbnail = rs.fields("haveThumbnail")
                If bHaveThumbnail Then
                    sPath = rs.fields("thumbnailPath")
                Else
                    sPath = rs.fields("path")
                End If
                ' Rows without a position or a path are skipped here; the cleanup after the loop
                ' deletes them.
                If iR <= 0 Then GoTo continueFor

                If Len(sPath) = 0 Then GoTo continueFor

                ' A rtfId of 0 is looked up by which template field contains the cell; if nothing
                ' matches, it stays 0 and GetFld below decides.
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

                If oFld.BaseType <> CESEnum_BaseType.xdbPicture Then GoTo continueFor

                needSetRange = False
                oT = oFld.Parent

                ' In vertical tables the field range is authoritative; needSetRange writes the
                ' corrected cell back into case_pic.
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

                    ' And binds tighter than Or, so this runs for every barcode call but for
                    ' signatures only after the first show. The stored cell is moved by the gap
                    ' between the template field origin and the field's current origin. For
                    ' example, iR=6, Rf=5 and r1=8 gives 6-(5-8)=9.
                    If barcode OrElse oFld.isSignature AndAlso Not onFstShow Then
                        Dim oRtf As ESRtField = m_oTabs.FindFld(rtfId)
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

                    Call Me.ShowDataOnFlds("T" & CType(oT.TabId, String) & ":F" & oFld.fldId.ToString(), True, False, False)
                    GoTo continueFor
                End If

                ' A shift above can still leave row 0.
                If iR = 0 Then GoTo continueFor

                '加载数据时解析条码
                If Not onFstShow AndAlso Me.CheckDecodeFld(oFld) Then
                    If Not Me.DecodeBarcode(sPath, iR, iC, oFld, barcodes, hTabs, tabs, hBarcodeTabs, barcodeTabs, "") Then
                        GoTo continueFor
                    End If

                    ' fldRng grows into the bounding box of decoded cells. r1=0 means unset, and
                    ' only cells on the first decoded sheet extend it.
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
                If oFld.StdType = CESEnum_StdType.xdbExcel Then
                    needCompress = True
                End If

                ' On the first show the files are already current, so only the watch is
                ' registered.
                If Not onFstShow Then
                    FileChange(oFld, iSh, iR, iC, sPath, "")
                End If
                AddFileWatch(oFld, sPath)

                ' The last flag is False only for signature fields.
                If m_oOperator.AddPicture(iSh, iR, iC, sPath, picName, bVisible, needCompress, oFld.fld2dBarcodeType,
                                          Not (oFld.StdType = CESEnum_StdType.xdbSign), iW, iH) Then

                End If

                If removePic Then
                    m_oClearFiles.Add(sPath)
                End If

                s = "update case_pic set name=?,w=?,h=?"
                ' iR and iC are Integers, so concatenating them needs no quoting.
                If needSetRange Then
                    s &= ",r = " & iR & ",c = " & iC
                End If

                s &= " where kk=? and rowid=?"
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
        ' Runs even when no rows were pending. It drops rows that cannot be shown (no row, or
        ' neither path set), then marks every row of this case as shown (state 0), so the next
        ' call only picks up newly added rows.
        s = "delete from case_pic where kk = ? and state = 1 and (r = 0 or (path = '' and thumbnailPath = ''))"
        m_oDbaLocal.ExecSql(s, params, Nothing, False, Nothing)

        s = "update case_pic set state=0 where kk=?"
        m_oDbaLocal.ExecSql(s, params, Nothing, False, Nothing)

        ' Triggers fire even when nothing was decoded; the collections are then empty and fldRng
        ' is unset.
        If triggerRule Then
            CreTriggerObjs(hTabs, tabs, hBarcodeTabs, barcodeTabs, True, fldRng, True)
        End If
        Return True
    End Function

    '是否显示字段上的图片
    Private Function CheckFldVisible(ByVal rtfId As Integer) As Boolean
        If Len(m_sHiddenFlds) = 0 Then
            Return True
        End If

        ' Both sides are wrapped in commas so an id only matches a whole entry. For example, rtfId
        ' 2 does not match in "12,3".
        Return InStr(1, "," & m_sHiddenFlds & ",", "," & rtfId & ",") <= 0
    End Function

    Private Sub DeleteLinks()
        Dim iSh As Integer
        Dim oFld As XlField
        Dim oT As XlTable
        Dim rng As XlRng
        For Each oT In m_oXlTabs
            iSh = oT.SheetId
            ' Every link field loses its links across its whole range on its table's sheet.
            For Each oFld In oT
                If oFld.BaseType = CESEnum_BaseType.xdbLink Then
                    rng = oFld.Rng
                    m_oOperator.deleteLinks(iSh, rng.r1, rng.c1, rng.r2, rng.c2)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The sheet picture is removed first; the database row must match name, sheet and cell
    ''' exactly.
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
                ' For URL links the display text is also the target.
                If rs.fields("type") = "url" Then
                    sPath = sDisplay
                End If

                rtfId = rs.fields("rtfId")

                oFld = m_oXlTabs.GetFld(rtfId)

                If oFld Is Nothing Then
                    GoTo ContinueFor
                End If

                ' Only link fields and URL fields are drawn; other rows are skipped.
                If oFld.BaseType <> CESEnum_BaseType.xdbLink And Not oFld.isUrl Then
                    GoTo ContinueFor
                Else
                    oT = oFld.Parent
                    If oT.Style = CESEnum_TabStyle.TABSTYLE_VERT Then
                        iR = oFld.Rng.r1
                        iC = oFld.Rng.c1
                    End If
                End If

                If iR = 0 Then
                    GoTo ContinueFor
                End If

                ' In read-only mode each sheet is locked once; dictProtected records the sheets
                ' already handled.
                If m_bReadOnly AndAlso Not dictProtected.ContainsKey(iSh) Then
                    m_oOperator.SetRngLocked(iSh, 1, 1, 1, 1, False, True, CESEnum_SetPromptStyleType.PROMPTSTYLE_None)
                    dictProtected.Add(iSh, 0)
                End If

                AddFileWatch(oFld, sPath)
                ' Read-only books and locked fields get links without a prompt style.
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
        ' Same cleanup as for pictures: unusable rows go, the rest are marked shown.
        s = "delete from case_link where kk=? and state = 1 and (r = 0 or path = '')"
        m_oDbaLocal.ExecSql(s, params, Nothing, False, Nothing)

        s = "update case_link set state = 0 where kk=?"
        m_oDbaLocal.ExecSql(s, params, Nothing, False, Nothing)

        Return True
    End Function







End Class
