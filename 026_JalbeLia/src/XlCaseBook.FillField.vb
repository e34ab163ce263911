' Fills case-book tables from value arrays, copies a previous case's kept field data, reorders
' grid rows, checks for manually run task rules and pastes clipboard values. FillFld stores the
' values in the local table through FillFld_insIntoLocalDB_, then redraws the sheet from that
' table and builds triggers over the filled range. CopyFromLastBook works only on the local
' database and hands back, through changedFlds, the tables and fields it filled. FillFld switches
' off events, screen updating and refresh and lifts book protection before drawing, and restores
' each only if it was the one to change it; PasteVOnly does the same for protection.
Option Strict Off
Option Explicit On
Imports ADODB
Imports CLDBCommon
Imports ESCore
Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Writes arrV into the fields named in flds (comma separated), then redraws the active table
    ''' from the local database and builds trigger objects for the filled cells. For multi-row
    ''' styles the last array dimension counts the rows (or columns for fdRight), so a rank-2 array
    ''' is indexed (field, row).
    ''' </summary>
    Friend Sub FillFld(ByVal flds As String, ByRef arrV As Object, Optional ByVal lockFlds As String = "", Optional ByVal picRtfId As Integer = 0, Optional ByVal picName As String = "", Optional ByVal picPath As String = "", Optional ByVal otherTab As Boolean = False, Optional ByVal fillDirect As CesEnum_FillDirect = CesEnum_FillDirect.fdNone)
        Dim arrFlds() As String
        Dim rn As Integer, cn As Integer
        Dim enableXl As Boolean = False
        Dim bEnableEvent As Boolean
        Dim bEnableRefresh As Boolean, unPrtct As Boolean
        Dim oTriggerObjs As New Dictionary(Of String, String)
        Dim v As String = ""
        Dim otherTabTriggerObjs As New Dictionary(Of String, String)
        Dim trigger As String
        Dim i As Integer, ub As Integer
        Dim actF As XlField
        Dim actT As XlTable
        Dim actCf As XlRng
        Dim actTLocalName As String
        trigger = String.Empty
        ' Any error is shown by EH1 and then resumes at EH, so the sheet state is restored on
        ' failure as well as on success.
        On Error GoTo EH1
        actT = m_oActT
        actF = m_oActF
        '--------------------对于专业的操作__________________________________
        If otherTab Then
            ' For another table, filling starts at the field's own first cell and the table's
            ' whole range is cleared of values before redrawing.
            GetRnCn_(actF, actT.Style, actF.Rng.r1, actF.Rng.c1, rn, cn)
            m_oOperator.ClearRngVal(actT.Rng.sheetIdx, actT.Rng.r1, actT.Rng.r2, actT.Rng.c1, actT.Rng.c2, False, False, True, "", False, False, True)
        Else
            GetRnCn_(actF, actT.Style, ActiveRng.r1, ActiveRng.c1, rn, cn)
        End If
        Dim ubt_1 As Integer, ubc_1 As Integer, i_1 As Integer
        Dim st_1 As CESEnum_TabStyle
        Dim insRn As Integer, insCn As Integer
        Dim t As XlTable
        Dim rn_1 As Integer
        '----------------------------------------------------------------------------
        Dim unMerge_1 As Boolean = False
        ' The local table is written before events and redraw are touched, because the ShowData_
        ' calls below read their values back from it.
        If flds <> "" Then
            arrFlds = Split(flds, ",")
            FillFld_insIntoLocalDB_(actT, arrFlds, arrV, rn, cn, fillDirect)
        End If
        ' Each flag records whether this call switched the feature off, so only those features are
        ' switched back on in EH.
        bEnableEvent = DisableEvent()
        enableXl = m_oOperator.EnableExcel(False)
        bEnableRefresh = DisableRefresh()
        '-------------------------------------------------------
        unPrtct = UnProtectBook(False)
        '---------------------------------
        If actT.Style = CESEnum_TabStyle.ESNrc Then
            ' Late-bound Rank and UBound on the last dimension give the number of records: a 2×5
            ' array gives ubt_1 = 5.
            ubc_1 = arrV.rank()
            ubt_1 = UBound(arrV, ubc_1) + 1
            st_1 = IIf(fillDirect = CesEnum_FillDirect.fdRight, CESEnum_TabStyle.ESNc, CESEnum_TabStyle.ESNr)
            ' Rows or columns missing below the table's end: ActiveRng.r1 = 8, five records and r2
            ' = 10 give 8 + 5 − 10 − 1 = 2 rows inserted after row 10.
            insRn = IIf(st_1 = CESEnum_TabStyle.ESNr, ActiveRng.r1 + ubt_1 - actT.Rng.r2 - 1, ActiveRng.c1 + ubt_1 - actT.Rng.c2 - 1)
            If insRn > 0 Then
                insCn = IIf(st_1 = CESEnum_TabStyle.ESNr, actT.Rng.r2, actT.Rng.c2)
                t = Me.XlTables.Item(String.Format("T{0}_{1}", actT.TabId, IIf(st_1 = CESEnum_TabStyle.ESNr, 1, 2)))
                InsertRow(st_1, actT.SheetId, insCn, insRn, actT, 0, False, False, False, False)
            End If
        End If
        '----------------------------------
        If actT.Style <> CESEnum_TabStyle.ESSheet Then
            ' Merged cells of active fields are split before values are written and merged again
            ' by SetMerge in EH.
            For i_1 = 1 To actT.FieldNum
                Dim f_2 As XlField = actT.Item(i_1)
                If f_2.Status And f_2.isMerge Then
                    unMerge_1 = True
                    UnMerge(actT.Style, f_2)
                End If
            Next
        End If
        ' The redraw routine depends on the style: single-record sheet, multi-row list starting at
        ' rn, or row-and-column matrix.
        If actT.Style = CESEnum_TabStyle.ESSheet Then
            ShowData_1_(actT, False, flds, "", lockFlds, False, False, False, Me.EnableShareDoc)
        Else
            If actT.Style <> CESEnum_TabStyle.ESNrc Then
                ShowData_n_(actT, False, flds, "", rn, lockFlds, 0, "", False, True, False, False, True, True, Me.EnableShareDoc)
            Else
                ShowData_match(actT, False, flds, False, lockFlds, "", False, False, False, Me.EnableShareDoc)
            End If
        End If
        '-------------------------------------------------------------
        If picRtfId <> 0 AndAlso picName <> "" AndAlso picPath <> "" Then
            ' A picture is stored only when id, name and path are all given; a failed insert is
            ' raised as a normal error and ends in EH1.
            If g_oEMnew.InsertPicToLocalDB(m_sKk, m_sRtId, actT.TabId, picRtfId, picName, picPath, 102, 126) = False Then
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
            End If
        End If
        Show_Pic_(False, False, False, False, True)
        Show_Link_(False, False)
        SetFormControlValue()
        ' Events are switched on here so trigger collection runs with events enabled; the flag is
        ' cleared so EH does not enable them a second time.
        If bEnableEvent Then
            bEnableEvent = False
            EnableEvent()
        End If
        actTLocalName = ""
        ' Each filled field adds its dependent objects in this table and in other tables to the
        ' two dictionaries.
        If flds <> "" Then
            '------获取触发器
            ub = UBound(arrFlds)
            For i = 0 To ub
                Dim f_1 As XlField = actT.Item(arrFlds(i))
                '-------------------
                GetTriggerObjs(actT.LocalName, f_1, oTriggerObjs, v, otherTabTriggerObjs, trigger, "")
            Next
        End If
        actCf = Nothing
        ' With no rules and no triggers, control jumps straight to EH_end and CreTriggerObjs gets
        ' a Nothing range.
        If m_oRuleAgent.IsEmpty Then
            If oTriggerObjs.Count > 0 OrElse otherTabTriggerObjs.Count > 0 Then
                '修改成可以没有主表的情况下，进行点击行。
            Else
                GoTo EH_end
            End If
        End If
        ' If refresh was on before this call it is switched on and at once off again, and
        ' bEnableRefresh again marks it for restoring in EH.
        If bEnableRefresh = True Then
            EnableRefresh()
        End If
        bEnableRefresh = DisableRefresh()
        ' actCf starts as a copy of the active field's range and is narrowed to the rows or
        ' columns just filled.
        actCf = actF.Rng.Clone()
        If actT.Style <> CESEnum_TabStyle.ESSheet Then
            rn_1 = arrV.rank()
            ub = UBound(arrV, rn_1)
            '----------------------------------
            If m_oActT.Style = CESEnum_TabStyle.ESNr Then
                ' With ub = 2 (three values) and r2 = 10: starting at row 5 gives rows 5–7;
                ' starting at row 9 would pass row 10, so the range becomes rows 8–10.
                If ActiveRng.r1 + ub > actCf.r2 Then
                    actCf.r1 = actCf.r2 - ub
                    '不变
                Else
                    actCf.r1 = ActiveRng.r1
                    actCf.r2 = actCf.r1 + ub
                End If
            ElseIf m_oActT.Style = CESEnum_TabStyle.ESNc Then
                If ActiveRng.c1 + ub > actCf.c2 Then
                    actCf.c1 = actCf.c2 - ub
                Else
                    actCf.c1 = ActiveRng.c1
                    actCf.c2 = actCf.c1 + ub
                End If
            End If
            '-------------------------
        End If
EH_end:
        CreTriggerObjs(oTriggerObjs, v, otherTabTriggerObjs, trigger, True, actCf, True)
EH:
        On Error Resume Next
        If unMerge_1 Then SetMerge(actT)
        ' ActV takes the operator's current value after the fill.
        ActV = m_oOperator.value2
        If enableXl Then m_oOperator.EnableExcel(True)
        If bEnableEvent Then EnableEvent()
        If bEnableRefresh Then EnableRefresh()
        If unPrtct Then ProtectBook(0)
        Exit Sub
EH1:
        Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "fill fld", True, False)
        Resume EH
    End Sub

    ''' <summary>
    ''' Replaces every row of the case (kk = m_sKk) in t's local table with the values of arrV.
    ''' Parameter slot 0 is kk, slot 1 is rn, field j goes to slot j + 2, and for matrix tables cn
    ''' follows the last field at ub + 3.
    ''' </summary>
    Private Sub FillFld_insIntoLocalDB_(ByRef t As XlTable, ByRef arrFlds() As String, ByRef arrV As Object, ByVal rn As Integer, Optional ByVal cn As Integer = 0, Optional ByVal fillDirect As CesEnum_FillDirect = CesEnum_FillDirect.fdNone)
        '-------------------------------------------------------------------------
        '函数功能：实现FillFld函数的值到本地库的功能
        '参数含义：
        '   t--------需要实现的表格
        '   arrFlds--对应表格的字段名称
        '   arrV--------------------需要填充的数据（1d为行，2d为列）的数组
        '   rn,cn-------------------起始单元格
        '--------------------------------------------------------------------------
        If rn = 0 Then rn = 1
        If cn = 0 Then cn = 1
        Dim ub As Integer  '数组的上标
        Dim ubr As Integer, ubc As Integer  '数组上标
        Dim vAll As Object  '单个字段的值
        Dim f As XlField
        Dim value, localName As String
        Dim c As CLDBCommon.cESParams
        Dim i As Integer, j As Integer
        Dim pic As String
        Dim sql As String
        Dim cTmp As CLDBCommon.cESParams
        Dim fileName As String
        Dim link_text As String
        ub = UBound(arrFlds)
        ubc = arrV.rank()
        ubr = UBound(arrV, ubc)
        c = New CLDBCommon.cESParams
        '----------------------------------------------
        With t
            localName = .LocalName
            cTmp = New cESParams
            cTmp.SetText(0, "kk", m_sKk, False, False, Nothing)
            '-----------------------------------------
            m_oDbaLocal.DeleteTable(localName, cTmp, Nothing, Nothing, Nothing)
        End With
        fileName = ""
        For i = 0 To ubr
            c.SetText(0, "kk", m_sKk, False, False, Nothing)
            ' fdRight keeps every record on row rn and moves the column instead (cn + i below);
            ' otherwise each record takes the next row.
            c.SetInt(1, "rn", IIf(fillDirect = CesEnum_FillDirect.fdRight, rn, rn + i), False, Nothing)
            '------------------------------------------
            For j = 0 To ub
                value = arrFlds(j)
                f = t.Item(value)
                ' An unknown field name raises an error, which ends the insert at that point.
                If f Is Nothing Then Err.Raise(-1, , ResourceControl.LoadResString(28611))

                ' With a one-dimensional array, element i is the value for every field of record
                ' i; otherwise the first index picks the field.
                If ubc = 1 Then
                    vAll = arrV(i)
                Else
                    vAll = arrV(j, i)
                End If
                If f.BaseType = CESEnum_BaseType.PIC AndAlso Not String.IsNullOrEmpty(vAll) Then
                    pic = g_oEMnew.picToLocal(vAll, 1)
                    ' fileName keeps only the extension with its dot: for "a\b.png" Len is 7 and
                    ' the dot is at 4, so Right takes 4 characters, ".png".
                    If pic <> "" Then _
                        fileName = Right(pic, Len(pic) - InStrRev(pic, ".") + 1)

                    sql = "insert into case_pic(kk,no,state,name,type,path,RtfId,sh,r,c)"
                    ' Single quotes are doubled in every text value so it stays inside its SQL
                    ' literal.
                    sql = sql & " values ('" & Replace(m_sKk, "'", "''") & "','',1,'" & Replace(CStr(vAll), "'", "''") & "','" & Replace(fileName, "'", "''") & "','" & Replace(pic, "'", "''") & "'," & f.fldId & "," & f.sheetId & ",0,0)"
                    m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)

                    ' If the picture could not be stored locally the field value is emptied.
                    If pic = "" Then vAll = Nothing
                ElseIf f.BaseType = CESEnum_BaseType.LNK AndAlso Not String.IsNullOrEmpty(vAll) Then
                    '获取link的文件名
                    pic = g_oEMnew.picToLocal(vAll, 2)
                    Dim _path As String = ""
                    ' link_text is the part after the last backslash; InStrRev returns 0 when
                    ' there is none, so Mid(pic, 1) keeps the whole path.
                    Dim p_1 As Integer = InStrRev(pic, "\")
                    link_text = pic
                    If p_1 >= 0 And p_1 < Len(pic) Then
                        link_text = Mid(pic, p_1 + 1)
                    End If
                    ' fileName and _path are passed to MapPath_ and then written into the
                    ' case_link row.
                    MapPath_(pic, fileName, _path)


                    ' If the name contains the field value, that value and one more character are
                    ' cut from the front: "doc" in "doc_report.txt" leaves "report.txt".
                    If InStrRev(link_text, vAll) > 0 Then
                        link_text = Mid(link_text, Len(vAll) + 2)
                    End If

                    sql = "insert into case_link(kk,state,name,type,rtfId,path,r,display,fileName,sh)"
                    sql = sql & " values ('" & Replace(m_sKk, "'", "''") & "',1,'" & Replace(CStr(vAll), "'", "''") & "','" & Replace(fileName, "'", "''") & "'," & f.fldId & ",'" & Replace(pic, "'", "''") & "',0, '" & Replace(link_text, "'", "''") & "','" & Replace(_path, "'", "''") & "'," & m_oOperator.activeSheetId & ")"
                    m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)


                End If
                DBHelper.SetColObject(c, value, vAll, DbType_(f.BaseType), False, Nothing, False, j + 2)
            Next
            If t.Style = CESEnum_TabStyle.ESNrc Then _
                c.SetInt(ub + 3, "cn", IIf(fillDirect = CesEnum_FillDirect.fdRight, cn + i, cn), False, Nothing)
        Next
        ' The parameter set built in the loop is written to the local table with a single
        ' InsertTable call.
        m_oDbaLocal.InsertTable(localName, c, Nothing, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' 获取
    ''' </summary>
    ''' <param name="lastBook"></param>
    ''' <param name="changedFlds"></param>
    ''' <returns></returns>
    ''' <remarks>需要保证数据全部在本地库的前提。</remarks>
    Public Function CopyFromLastBook(ByRef lastBook As XlCaseBook, ByRef changedFlds As String) As Boolean
        Dim hashChangedTabnFlds As New Dictionary(Of String, String)
        Dim arrChangedTabnFlds() As String, i As Integer, ub As Integer, rsTmp As CLDBCommon.IESRecordset = Nothing
        Dim t As XlTable
        Dim tabLocalName As String
        Dim language As String
        Dim curKk As String
        Dim sql As String
        Dim picIds As String = ""
        Dim PicLinkIds As String = ""
        Dim formatIds As String = ""
        Dim bIntrans As Boolean
        bIntrans = False
        Try
            If Len(changedFlds) > 0 Then '把上一个case里边的数据取出，
                arrChangedTabnFlds = Split(changedFlds, ";")
                For i = 0 To UBound(arrChangedTabnFlds)
                    hashChangedTabnFlds.Add(Split(arrChangedTabnFlds(i), ":")(0), Split(arrChangedTabnFlds(i), ":")(1))
                Next
            End If
            language = Replace(lastBook.KK, "'", "''")
            curKk = Replace(m_sKk, "'", "''")
            ' A transaction is opened only when none is running, and only then is it committed or
            ' rolled back here, so a caller's transaction stays under its control.
            bIntrans = m_oDbaLocal.inTrans
            If bIntrans = False Then m_oDbaLocal.BeginTrans()

            For Each t In lastBook.XlTables
                Dim flds As String, strFlds As String
                strFlds = ""
                flds = ""
                ub = t.FieldNum
                tabLocalName = t.LocalName
                For i = 1 To ub
                    With t.Item(i)
                        If .NoClear = True Then
                            '<清除/待计算>的字段不取上一卡片数据
                            '单例需要先保存，再添加到表中。在之后方法update中，从数据库读数据填充到表格中
                            If t.Style = CESEnum_TabStyle.ESSheet And (Not (.BaseType = CESEnum_BaseType.PIC Or .BaseType = CESEnum_BaseType.LNK)) Then
                                sql = "select " & .LocalName & " from " & tabLocalName & " where kk='" & language & "'"
                                rsTmp = m_oDbaLocal.ExecQuery(sql, Nothing, Nothing)
                                Using rsTmp
                                    If CStr(rsTmp.fields(0, "")) <> "" Then
                                        sql = "update @t set @f=(select @f from @t where kk='@kk0') where kk='@kk1' "
                                        sql = Replace(sql, "@t", tabLocalName)
                                        sql = Replace(sql, "@f", .LocalName)
                                        sql = Replace(sql, "@kk0", language)
                                        sql = Replace(sql, "@kk1", curKk)
                                        m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
                                    End If
                                End Using
                            End If
                            ' Link and picture fields are copied later through case_link and
                            ' case_pic by field id; special-format fields also have their
                            ' case_Format rows copied.
                            If .BaseType = CESEnum_BaseType.LNK Then
                                PubFunc.AppItemToList(CStr(.fldId), PicLinkIds, ",", False)
                            ElseIf .BaseType = CESEnum_BaseType.PIC Then
                                PubFunc.AppItemToList(CStr(.fldId), picIds, ",", False)
                            Else
                                If .FldSpecial = True Then PubFunc.AppItemToList(CStr(.fldId), formatIds, ",", False)
                                PubFunc.AppItemToList(.LocalName, strFlds, ",", False)
                            End If
                            PubFunc.AppItemToList(.LocalName, flds, ",", False)
                        End If
                    End With
                Next
                ' Multi-row tables copy whole rows with their positions: fields A,B of a matrix
                ' table give "insert into T (kk,cn,rn,A,B) select 'cur',cn,rn,A,B from T where
                ' kk='last'".
                If t.Style <> CESEnum_TabStyle.ESSheet And Len(strFlds) > 0 Then
                    strFlds = "rn," & strFlds
                    If t.Style = CESEnum_TabStyle.ESNrc Then strFlds = "cn," & strFlds
                    sql = "insert into @t (kk,@f) select '@kk1',@f from @t where kk='@kk0' "
                    sql = Replace(sql, "@t", tabLocalName)
                    sql = Replace(sql, "@f", strFlds)
                    sql = Replace(sql, "@kk0", language)
                    sql = Replace(sql, "@kk1", curKk)
                    m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
                End If
                If Len(flds) > 0 Then
                    ' The copied fields are merged into any list the caller already gave for this
                    ' table.
                    If hashChangedTabnFlds.ContainsKey(tabLocalName) Then
                        Dim tf As String = hashChangedTabnFlds(tabLocalName)
                        PubFunc.MergeSet(tf, flds, ",")
                        hashChangedTabnFlds(tabLocalName) = tf
                    Else
                        hashChangedTabnFlds.Add(tabLocalName, flds)
                    End If
                End If

            Next
            If picIds <> "" Then
                ' Copied picture, link and format rows are reset to r = 0 and c = 0.
                sql = "insert into case_pic(kk,state,type,path,rtfId,sh,r,c) select '@kk0',1,type,path,rtfId,sh,0,0 from case_pic where kk = '@kk1' and rtfId in (" & picIds & ")"
                sql = Replace(sql, "@kk0", curKk)
                sql = Replace(sql, "@kk1", language)
                m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            End If
            If PicLinkIds <> "" Then
                sql = "insert into case_link(kk,state,type,path,rtfId,sh,display,filename,r,c) select '@kk0',1,type,path,rtfId,sh,display,filename,0,0 from case_link where kk = '@kk1' and rtfId in (" & PicLinkIds & ")"
                sql = Replace(sql, "@kk0", curKk)
                sql = Replace(sql, "@kk1", language)
                m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            End If
            If formatIds <> "" Then
                sql = "insert into case_Format(kk,rtfId,sh,data,r,c) select '@kk0',rtfId,sh,data,0,0 from case_Format where kk = '@kk1' and rtfId in (" & formatIds & ")"
                sql = Replace(sql, "@kk0", curKk)
                sql = Replace(sql, "@kk1", language)
                m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            End If
            If Not bIntrans AndAlso m_oDbaLocal.inTrans Then
                m_oDbaLocal.CommitTrans()
            End If
            ' changedFlds is rewritten only when at least one table has changed fields; otherwise
            ' the caller's value is left as it was.
            If hashChangedTabnFlds.Count > 0 Then changedFlds = JoinHash(hashChangedTabnFlds, ";", ":", True)
            Return True
        Catch ex As Exception
            If Not bIntrans AndAlso m_oDbaLocal.inTrans Then
                m_oDbaLocal.RollbackTrans()
            End If
            '发生异常
            Return False
        Finally
            If rsTmp IsNot Nothing Then
                rsTmp.Dispose()
            End If
        End Try
    End Function

    ''' <param name="tLocalName"></param>
    ''' <param name="orderBy"></param>
    ''' <remarks>
    ''' 只有binggrid中才能排序，其他的需要刷新到excel才行
    ''' </remarks>
    Private Sub ShowData_Reorder(ByVal tLocalName As String, ByVal orderBy As String)
        Dim t As XlTable = m_oXlTabs.Item(tLocalName)
        Dim k As Integer
        If Xl_2_localDb_nx(t, "", False, Nothing, False, False) = False Then Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        ' An empty table has nothing to reorder.
        If t.MaxRn = 0 Then Exit Sub
        ShowData_n_(t, False, "", "", 1, "", k, orderBy, False, False, False, False, False, False, False)
        Show_Link_(False, False)
        Dim hashChangedFld As New Dictionary(Of String, Integer)
        Dim actCf As XlRng

        If t.MaxRn > k Then '结尾的几行于为本地库的数据，没有在excel中
            actCf = t.Item(1).Rng.Clone()
            If t.Style = CESEnum_TabStyle.ESNr Then
                ' With r1 = 3, k = 20 and MaxRn = 25 the cleared range runs from row 23 to row 48.
                actCf.r1 = actCf.r1 + k
                actCf.r2 = actCf.r1 + t.MaxRn
            ElseIf t.Style = CESEnum_TabStyle.ESNc Then
                actCf.c1 = actCf.c1 + k
                actCf.c2 = actCf.c1 + t.MaxRn
            End If
            Rule_clearFlds(hashChangedFld, t, t.FldsList, Enum_RuleFillOp.empty, True, actCf, 1, CESEnum_TabStyle.ESNr, False, "")
        End If
    End Sub
    '----是否需要申请需要手工执行
    Friend Function HasRule_manualApp() As Boolean
        HasRule_manualApp = False
        Dim i As Integer, r As cRuleBase
        For i = 0 To m_oRuleQrys.Count - 1
            r = m_oRuleQrys.Item(i)
            ' Both sides are wrapped in commas so only whole items match: 1 is not found in
            ' ",11,21,".
            If InStr(1, "," & r.Op & ",", "," & CStr(Enum_RuleType.rulTsk) & ",") > 0 Then
                If r.AppVBA = False Then
                    HasRule_manualApp = True
                    Exit For
                End If
            End If
        Next
        For i = 0 To m_oRuleUpdsManualExec.Count - 1
            r = m_oRuleUpdsManualExec.Item(i)
            If InStr(1, "," & r.Op & ",", "," & CStr(Enum_RuleType.rulTask) & ",") > 0 Then
                If r.AppVBA = False Then
                    HasRule_manualApp = True
                    Exit For
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Pastes the clipboard text as values only into the active cell range, lifting book protection
    ''' for the paste and putting it back afterwards.
    ''' </summary>
    Friend Sub PasteVOnly()
        On Error GoTo EH1
        ' Locked cells and an empty clipboard end the call before protection is touched.
        If m_oOperator.CellIsLocked Then Exit Sub

        Dim unprotBookRet As Boolean
        Dim s As String
        Dim s1 As String
        s = CesClipBoard.GetText()
        If Len(s) = 0 Then Exit Sub
        '------------------------------
        unprotBookRet = UnProtectBook(False)
        If unprotBookRet = True Then
            s1 = CesClipBoard.GetText()
            ' The clipboard is read again after unprotecting; if its text differs from what was
            ' read before, the earlier text is put back so the paste uses what the user copied.
            If s1 <> s And s <> "" Then
                CesClipBoard.SetText(s)
            End If
        End If
        m_oOperator.PasteVOnly()
EH:
        On Error Resume Next
        ' Protection is restored only when this call removed it, including after an error shown
        ' through EH1.
        If unprotBookRet Then Call ProtectBook(0)
        Exit Sub
EH1:
        Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "PasteVOnly", True, False)
        Resume EH
    End Sub

End Class
