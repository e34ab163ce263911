' Prepares and applies the data of a case workbook. Before saving, it gathers the positions of
' link-field cells into the local database and queues them for merging after fill. It also maps
' file paths onto the login working directory and converts a cell into record and column numbers
' inside a field, and it reads field values. FillFld writes values into the active field, redraws
' the table, and runs triggers, while restoring the events, calculation, refresh, protection and
' merge state it changed. The remaining members run the print check and the post-print and
' post-export rules. Option Compare Text makes the `=`/`<>` string tests and the default InStr
' case-insensitive.
Option Compare Text

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "Upload_获取链接信息"
    ''' <summary>
    ''' 获取链接信息,Isnew时不用
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function PreSave_GetLinks() As Boolean
        ' Filled by LoadFromLocalDb with one column per record. The loop reads row 0 as the sheet
        ' id, row 2 as the column and row 3 as the row, and splices rows 4 and 1 into the SQL.
        Dim arr(0 To 4, 0) As Object
        Dim r As Integer, rMax As Integer
        Dim fld As XlField, st As CESEnum_TabStyle
        Dim rs As CLDBCommon.IESRecordset
        Dim sql As String
        Dim rn As Integer, cn As Integer
        Dim fldId As Integer
        Dim shtId As Integer
        Dim fName As String
        Dim pars As New CLDBCommon.cESParams

        ' With no link fields in the book, nothing is written and the save may go on.
        If Not m_bHasLinkFld Then
            Return True
        End If

        'Array:Row0:rn;Row1:Fcode;Row2:lc;Row3:lr;Row4:kk
        Try

            ' The same pars object, holding m_sKk as parameter 0, is passed to every later ExecSql
            ' and ExecQuery call in this function.
            pars.SetText(0, K8PS2303F4F2437AB124FB721E35BD59C1A7BF5D9, m_sKk, False, False, Nothing)
            m_oDbaLocal.ExecSql(S871C1B3C3D383FE51A22FC21169EA4092F5CB7D, pars, Nothing, False, Nothing)

            ' rMax receives the record count. When it is zero the loop below is skipped and only
            ' the later passes run.
            m_oOperator.LoadFromLocalDb(arr, rMax)
            Dim rn0 As Integer, cn0 As Integer
            Dim rtId As Long

            fld = Nothing
            For r = 0 To rMax - 1
                shtId = arr(0, r)
                cn = arr(2, r)
                rn = arr(3, r)
                ' The cell is passed as both corners. When it lies in a field, fld and st are
                ' returned by reference.
                If CheckCellInFld(shtId, cn, rn, cn, rn, fld, st, Nothing, False, False, Nothing) Then
                    fldId = fld.fldId
                    If fld.BaseType = CESEnum_BaseType.bsLink Then
                        ' A link field is processed when the authorised-field list equals the
                        ' fixed constant or contains fldId.
                        If m_oFillProp.fldsHasAuth = K09200A70142F45F0A7C3B7F91C5D7507 OrElse PubFunc.ItemExists(fldId, m_oFillProp.fldsHasAuth, K5B8D080DF4754A138719A329FF5C2A05) Then

                            ' Turns the absolute cell into 1-based record and column numbers (rn0,
                            ' cn0) inside the field.
                            GetRnCn_(fld, st, cn, rn, rn0, cn0)
                            ' Values are concatenated straight into the SQL text. pars is still
                            ' bound from the first statement.
                            sql = K1319A1D44CE145D482BF56FE3F37BD65 & arr(4, r) & K753D5FBD57CB44D694244FDC0DB2261F & arr(1, r) &
                                            K90B081AD6B41434490CB9196BEDD1DAD & rn0 & K8481E1F9D26942A9BC31B23810339EC6 & cn0 &
                                            KDEBFA39B13D4475BAB6028718BE208C5 & fldId & KABFA592D32A04C798DAD825C5A859D2C & cn & KA0DF89F4BA63468E87BE509690B40F76 & rn
                            m_oDbaLocal.ExecSql(sql, pars, Nothing, False, Nothing)

                        End If
                    End If
                End If
            Next

            ' The second pass runs only for an existing case whose authorised-field list is not
            ' the fixed constant, and it works from rows read back from the local database.
            If Not IsNew Then
                If m_oFillProp.fldsHasAuth <> K09200A70142F45F0A7C3B7F91C5D7507 Then

                    sql = K9279DE3ACBB341EC812BE7E823128B11
                    sql = sql & KD859F4491FD74DBFA52AE65A6AF7D553
                    sql = sql & K1BB27AD41514479A840C731D19FDBF8B & m_oFillProp.fldsHasAuth & KDB44AC69181544F69369DCB64B3BC053
                    Dim rs2 As CLDBCommon.IESRecordset
                    rs2 = m_oDbaLocal.ExecQuery(sql, pars, Nothing)
                    Using rs2
                        If Not rs2.eof Then
                            While Not rs2.eof
                                fldId = rs2.fields(4, 0)
                                rtId = rs2.fields(5, 0)
                                shtId = rs2.fields(1, 0)
                                cn = rs2.fields(2, 0)
                                rn = rs2.fields(6, 0)
                                If CheckCellInFld(shtId, cn, rn, cn, rn, fld, st, Nothing, False, False, Nothing) Then
                                    ' The id read from column 4 is replaced by the id of the field
                                    ' that actually contains the cell.
                                    fldId = fld.fldId
                                    If fld.BaseType = CESEnum_BaseType.bsLink Then
                                        GetRnCn_(fld, st, cn, rn, rn0, cn0)
                                        ' fName is the sheet id followed directly by the cell
                                        ' address built by CellCombiner.
                                        fName = shtId & "" & XlFunc.CellCombiner(cn, rn)
                                        sql = KC488DA0EC80F4F0D9567696D8D1804BE & fName & K122F4CCDF5F441059DF9C7DF7A8B55FD & rn0 & K48D275DA4B254913923C629B5A105F5D & cn0 & K63A7D8F7EEBC48B09CA2B890B562076B & fldId & K492F2AC48F2D46C2801E827D4A3C6F3F & cn & K515DA37ED20D4EC1A191963DFF4DA571 & rn
                                        m_oDbaLocal.ExecSql(sql, pars, Nothing, False, Nothing)
                                    End If
                                End If
                                rs2.MoveNext()
                            End While
                        End If
                    End Using
                End If
            End If

            sql = KF272734D65AE43308EBDFC32A12D60E9
            rs = m_oDbaLocal.ExecQuery(sql, pars, Nothing)
            Using rs
                While Not rs.eof
                    ' Only rows whose columns 5, 3 and 4 are all nonzero are queued as link
                    ' merges. `And` does not short-circuit, so all three fields are read.
                    If rs.fields(5, 0) <> 0 And rs.fields(3, 0) <> 0 And rs.fields(4, 0) <> 0 Then
                        Me.m_oOperator.UpsertIntoMergeToAfterFill("", rs.fields(5), rs.fields(3), rs.fields(4), CESEnum_BaseType.bsLink)
                    End If
                    rs.MoveNext()
                End While
            End Using


            ' Two fixed statements close the pass before success is returned.
            m_oDbaLocal.ExecSql(KA2DFE5DDAF5246228FC616E3EC6A2678, pars, Nothing, False, Nothing)
            m_oDbaLocal.ExecSql(K9218E021670142F4B020A51B147FBBA8, pars, Nothing, False, Nothing)
            Return True
        Catch ex As Exception
            ' After the error is recorded, Exit Function returns the Boolean default, False.
            m_err.SetError(ex, -1)
            Exit Function
        Finally

        End Try
    End Function
#End Region
#Region "Upload_保存其他独立文件,Word,Excel控件内容等"
    ''' <summary>
    ''' Rewrites path in place onto the working directory and returns the bare file name and its
    ''' extension through the optional ByRef arguments.
    ''' </summary>
    Private Sub MapPath_(ByRef path As String, Optional ByRef fileType As String = "", Optional ByRef fileName As String = "")
        Dim p As Integer, p2 As Integer
        Dim p1 As Integer
        Dim dir As String
        Dim fTag As String = ""
        ' An empty path leaves path, fileName and fileType unchanged.
        If path = "" Then
            Return
        End If
        ' A path containing any of the three markers is kept as is. The whole path becomes
        ' fileName and fileType becomes a fixed constant.
        If InStr(LCase(path), K7F2F99F85E0B4298983416A88378862A) > 0 _
            Or InStr(LCase(path), K35068A721C5F4F6EB7C8AC8F0A751336) > 0 _
            Or InStr(LCase(path), K9BB3953C84624058B3FFB51410A8FEF8) > 0 Then
            fileName = path
            fileType = K2DFE5836105F4213A28CE12BBC6A18BF
            Exit Sub
        End If
        ' p and p2 hold the last positions of two separators. The first one found picks both the
        ' name split and the tag fTag used below.
        p = InStrRev(path, K9428BEBC206A4D2CA5E60233E5FADC8F)
        p2 = InStrRev(path, K29B9A68C2D774389B89931A5F618281E)
        fileName = ""
        If p = 0 And p2 = 0 Then
            '就一个路径或文件名,
            fileName = path

        ElseIf p Then
            '带路径
            fileName = Mid(path, p + 1)
            fTag = K3410EF2DF5D942DDBB648C8746F260FC
        ElseIf p2 Then
            '带路径
            fileName = Mid(path, p2 + 1) '.doc
            fTag = K9948D5590F3046A68E8BFC3DB350DCCE

        Else
            fileName = Mid(path, p + 1) '.doc
            fTag = K364A93E45FB8481891217EC266AE0A4A

        End If
        '把工作路径以外的部分去掉;
        dir = gModule.g_newConnState.loginInfo.workDir
        ' Each match of backslash plus fTag climbs dir up one level and cuts path after the
        ' backslash and the two characters that follow it, so relative steps resolve against
        ' workDir.
        p = InStr(1, path, "\" & fTag, vbTextCompare)
        If p > 0 Then
            Do While p > 0
                p1 = InStrRev(dir, K1B031482F14E47AA9B32EC0110B0C39B, , vbTextCompare)
                If p1 > 0 Then
                    dir = Mid(dir, 1, p1 - 1)
                End If
                path = Mid(path, p + 3)
                p = InStr(1, path, K314D7CF46117459A88CACABDC1CA78B6 & fTag, vbTextCompare)
            Loop
            ' The shortened dir is joined to what remains of path, and any leftover fTag is turned
            ' into the separator.
            path = dir & K314D7CF46117459A88CACABDC1CA78B6 & Replace(path, fTag, K314D7CF46117459A88CACABDC1CA78B6)

        ElseIf fTag = "" Then
            ' A bare name with no separator is placed directly under workDir.
            path = dir & K314D7CF46117459A88CACABDC1CA78B6 & path

        End If
        ' fileType keeps the marker itself, taken from its last occurrence in the name, so a name
        ' without the marker gets an empty type.
        If InStrRev(fileName, K8184172CF7B7477FAC784D7014819131, , vbTextCompare) > 0 Then
            fileType = Mid(fileName, InStrRev(fileName, K8184172CF7B7477FAC784D7014819131, , vbTextCompare))
        Else
            fileType = ""
        End If

    End Sub
#End Region

#Region "取值赋值"
    ''' <summary>
    ''' Gives 1-based offsets inside field f. For example, byRow with f.Rng.r1=5 and lr=8 gives rn=4
    ''' and cn=0; simple always gives rn=1. An unmatched style leaves both values 0.
    ''' </summary>
    Private Sub GetRnCn_(ByRef f As XlField, style As CESEnum_TabStyle, lr As Integer, lc As Integer, ByRef rn As Integer, ByRef cn As Integer)
        rn = 0
        cn = 0

        If style = CESEnum_TabStyle.simple Then
            rn = 1
        Else
            If style = CESEnum_TabStyle.byRow Then
                rn = lr - f.Rng.r1 + 1
            ElseIf style = CESEnum_TabStyle.byCol Then
                rn = lc - f.Rng.c1 + 1
            ElseIf style = CESEnum_TabStyle.cross Then
                rn = lr - f.Rng.r1 + 1
                cn = lc - f.Rng.c1 + 1
            End If

        End If
    End Sub

    ''' <summary>
    ''' For simple tables it reads the whole field range. Otherwise it reads one cell: byRow fixes
    ''' the column to the field's first column, byCol fixes the row to its first row, and cross uses
    ''' r and c unchanged.
    ''' </summary>
    Friend Function GetVal(ByRef f As XlField, style As CESEnum_TabStyle, r As Integer, c As Integer) As Object
        Dim v As Object
        Dim row As Integer, col As Integer
        Dim cellRng As XlRng, fldRng As XlRng

        If style = CESEnum_TabStyle.simple Then
            fldRng = f.Rng
            v = GetRngVal_(fldRng, True, False, "")
        Else
            cellRng = New XlRng
            row = r
            col = c
            If style = CESEnum_TabStyle.byRow Then
                col = f.Rng.c1
            ElseIf style = CESEnum_TabStyle.byCol Then
                row = f.Rng.r1
            ElseIf style = CESEnum_TabStyle.cross Then
            End If
            cellRng.SetRng(row, col, row, col, f.Rng.sheetIdx)
            v = GetRngVal_(cellRng, True, False, "")
        End If
        Return v
    End Function
#End Region

    ''' <summary>
    ''' 可能引起变量：m_oEvents(b).recall
    ''''动作表为独立表，但表中要添加an、连接附件，修改附件状态图标
    '''动作表不能进入新增状态
    ''' </summary>
    ''' <param name="flds"></param>
    ''' <param name="arrV"></param>
    ''' <param name="lockFlds"></param>
    ''' <param name="picRtfId"></param>
    ''' <param name="picName"></param>
    ''' <param name="picPath"></param>
    ''' <remarks></remarks>
    Friend Sub FillFld(ByVal flds As String, ByRef arrV As Object, Optional ByVal lockFlds As String = "", Optional ByVal picRtfId As Integer = 0, Optional ByVal picName As String = "", Optional ByVal picPath As String = "")
        '填充完后，要将各列的主要属性恢复
        '1、宽度--增加列不会出现失真
        '2、单击属性--增加列不会出现失真
        Dim a() As String 'Array
        ' Any error jumps to errHandler, which reports it and resumes at errH, so the restore
        ' steps run on both paths.
        Dim uz As Integer
        Dim bEvent As Boolean
        Dim bCalc As Boolean 'If m,则设置calculation=xlCaculationmanual
        Dim bRefresh As Boolean
        Dim bProtect As Boolean
        Dim lockFldL As New Dictionary(Of String, String)
        Dim i As Integer
        Dim rt As XlField
        Dim tab As XlTable
        Dim rngAftFill As XlRng
        Dim ubV As Integer
        Dim s1 As String
        Dim fTab As XlField
        Dim bMerge As Boolean
        Dim trigDic As New Dictionary(Of String, String)
        Dim ids As String = String.Empty
        Dim cn0 As Integer, rn0 As Integer

        On Error GoTo errHandler

        tab = m_oActT
        rt = m_oActF
        ' rn0 and cn0 locate the active cell within the active field. They are used for the
        ' database insert and for the byRow/byCol display.
        GetRnCn_(rt, tab.Style, ActiveRng.r1, ActiveRng.c1, rn0, cn0)


        bCalc = False

        bMerge = False
        If flds <> "" Then
            ' The field list is written to the local database before anything is drawn, so the
            ' ShowData routines read the new values.
            a = Split(flds, K1B02B5E7AE3C47ACA3ED5636F080933B)
            FillFld_insIntoLocalDB_(tab, a, arrV, rn0, cn0)
        End If
        ' Each Disable/Set call returns whether it changed state. The flags let cleanup restore
        ' only what this call turned off.
        bEvent = DisableEvent()
        bCalc = m_oOperator.SetCalculation(False)
        bRefresh = DisableRefresh()

        bProtect = Me.UnProtectBook(False)
        '填充动作表不改征订数
        If tab.Style <> CESEnum_TabStyle.simple Then
            For i = 1 To tab.FieldNum
                fTab = tab(i)
                ' Bitwise test of the merge flag. Merged fields are split for the fill and merged
                ' again in cleanup through bMerge.
                If (fTab.Status And fTab.isMerge) Then
                    bMerge = True
                    Call UnMerge(tab.Style, fTab)
                End If
            Next

        End If
        ' The display routine depends on the layout: simple, row or column lists starting at rn0,
        ' or the cross matcher.
        If tab.Style = CESEnum_TabStyle.simple Then
            ShowData_1_(tab, False, flds, "", lockFlds, False, False, False)
        ElseIf tab.Style <> CESEnum_TabStyle.cross Then
            ShowData_n_(tab, False, flds, "", rn0, lockFlds, 0, "", False, True, False, False)
        Else
            ShowData_match(tab, False, flds, False, lockFlds, "", False, False, False)
        End If
        ' A picture is stored only when an id, a name and a path are all supplied. A failed insert
        ' raises into errHandler.
        If picRtfId <> 0 Then
            If picName <> "" And picPath <> "" Then
                If Not g_oEMnew.InsertPicToLocalDB(m_sKk, m_sRtId, tab.TabId, picRtfId, picName, picPath, 102, 126) Then
                    Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
                End If

            End If
        End If
        Call Show_Pic_(False, False, False)
        Call Show_Link_(False, False)
        ' Events come back on before triggers are gathered. Clearing bEvent stops cleanup from
        ' enabling them a second time.
        If bEvent Then
            bEvent = False
            Call EnableEvent()
        End If

        s1 = ""
        If flds <> "" Then
            ' a is assigned only when flds is non-empty, and the same guard protects this loop.
            uz = UBound(a)
            For i = 0 To uz
                fTab = tab(a(i))
                GetTriggerObjs(tab.LocalName, fTab, trigDic, s1, lockFldL, ids, "")
            Next
        End If

        rngAftFill = Nothing
        ' The fill range is needed only when rules, triggers or locked fields exist. Otherwise
        ' CreTriggerObjs gets Nothing.
        If Not Me.m_oRuleAgent.IsEmpty Or trigDic.Count > 0 _
            Or lockFldL.Count > 0 Then
            ' Refresh is switched back on and then off again, and bRefresh records the new state
            ' for cleanup.
            If bRefresh Then Call EnableRefresh()
            bRefresh = DisableRefresh()
            rngAftFill = rt.Rng.Clone

            If tab.Style <> CESEnum_TabStyle.simple Then
                ' The range covers the active position plus the upper bound of arrV. For example,
                ' active row 10 with UBound 2 spans rows 10 to 12 for byRow.
                ubV = UBound(arrV)
                If m_oActT.Style = CESEnum_TabStyle.byRow Then

                    rngAftFill.r1 = ActiveRng.r1
                    rngAftFill.r2 = rngAftFill.r1 + ubV
                ElseIf m_oActT.Style = CESEnum_TabStyle.byCol Then
                    rngAftFill.c1 = ActiveRng.c1
                    rngAftFill.c2 = rngAftFill.c1 + ubV
                End If
            End If
        End If
        Call CreTriggerObjs(trigDic, s1, lockFldL, ids, True, rngAftFill)
' Shared cleanup. Resume Next lets each restore step run even if an earlier one fails.
errH:
        On Error Resume Next
        If bMerge Then
            Call SetMerge(tab)
        End If
        ' ActV is refreshed from the operator after the fill.
        ActV = Me.m_oOperator.GetVal
        If bCalc Then
            m_oOperator.SetCalculation(True)
        End If
        If bEvent Then Call EnableEvent()
        If bRefresh Then Call EnableRefresh()
        If bProtect Then
            Call ProtectBook(0)
        End If
        Exit Sub
errHandler:
        Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, cModName, True)
        Resume errH
    End Sub

    ''' <summary>
    ''' Returns True only when the repository check passes. A failed check falls through to False,
    ''' and an exception is shown and also returns False.
    ''' </summary>
    Friend Function CheckPrintTimes() As Boolean
        Try

            Dim o As New cRepCaseRepo()
            o.Connect(g_newConnState, "", "")
            If o.CheckPrintTimes(Me.m_sRtId, m_sRcId, m_iWftId) Then
                Return True
            End If
        Catch ex As Exception
            Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, ex.Message, "", True, False)
            Return False
        End Try
    End Function

    Friend Sub ExecRuleAfterPrint()
        Try
            ' With no post-print rules there is nothing to run.
            If m_oRuleUpdPrint Is Nothing OrElse m_oRuleUpdPrint.Count = 0 Then
                Return
            End If
            Dim sTmp As String = ""
            ' Failure is raised so that the catch can show g_oEMnew's message through
            ' Err.Description.
            If Not g_oEMnew.ExecURules(m_oRuleUpdPrint, Me.RtId, Me.RcId, sTmp, _
                                     sTmp, sTmp, Me.KK, Me.WftId, Me.WftName, sTmp) Then
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
            End If
        Catch ex As Exception
            Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, Err.Description, "", True, False)
            Exit Sub
        End Try
    End Sub

    Friend Sub ExecRuleAfterExport()
        Try
            ' Same flow as ExecRuleAfterPrint, but for the export rule set.
            If m_oRuleUpdExport Is Nothing OrElse m_oRuleUpdExport.Count = 0 Then
                Return
            End If
            Dim sTmp As String = ""
            If Not g_oEMnew.ExecURules(m_oRuleUpdExport, RtId, RcId, sTmp, _
                                     sTmp, sTmp, KK, WftId, WftName, sTmp) Then
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
            End If
        Catch ex As Exception
            Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, Err.Description, "", True, False)
            Exit Sub
        End Try
    End Sub
End Class
