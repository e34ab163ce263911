' Runs the steps that prepare a case workbook for saving and then writes it to the local database
' and to the server database. PreSave_gen first unprotects the book and suspends events. Unless
' the save is temporary, it generates auto-ids and barcodes through oEm and applies rules and
' template checks. It then handles missing pictures, copies pictures, links and cell formats,
' saves any changed sign records, and finally restores protection and events. The picture,
' detail-table and file-property helpers below support this flow, and FileChange writes a file's
' properties into bound cells and fires their triggers. Option Compare Text makes the plain string
' comparisons here, such as disp = Value and CStr(objValue) = CStr(Value), case-insensitive.
Option Compare Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Returns True only when control reaches the Return True at the end of the Try; every Exit Try
    ''' falls through Finally and returns the default False. In batch import, failures are recorded
    ''' in m_err; otherwise they are shown in Excel or raised. When temporary is False, oEm is
    ''' called directly, so the caller must supply it.
    ''' </summary>
    Friend Function PreSave_gen(Optional ByRef temporary As Boolean = False, Optional ByRef oEm As cESM = Nothing, Optional ByVal reSave As Boolean = False, Optional ByVal inBatchImport As Boolean = False) As Boolean
        Dim bProtectBook As Boolean = False
        Dim bDisableEvent As Boolean = False

        Try
            ' Clears earlier errors, so in batch mode m_err reflects only this call.
            m_err.Reset()
            ' The flags record whether this call changed protection and events, so that Finally
            ' restores only what was changed here.
            bProtectBook = UnProtectBook(False)

            bDisableEvent = DisableEvent()

            Dim s_NewTrigger As String = ""
            Dim changedFldIds As String = ""

            If temporary = False Then

                ' When fields need auto-ids, sheet data is written locally first. The first
                ' argument is True only when none of those fields sit in a non-simple table.
                If m_oFillProp.fldIdsHasAutoIdBeforeSave <> "" Then
                    If Xl_2_localDb(Not Me.IsFldInDetailTable_(m_oFillProp.fldIdsHasAutoIdBeforeSave), False) = False Then Exit Try
                End If


                ' A failure aborts the save. If s_NewTrigger is non-empty afterwards, the fields
                ' it lists are redisplayed below.
                If oEm.CreAutoIdBeforeSave(KK, RtId, WftId, RcId, WiId, s_NewTrigger, "", 0) = False Then
                    If inBatchImport = True Then
                        m_err.SetError(oEm.ErrDescription)
                        Exit Try
                    Else
                        Call EchoMsgInExcel(oEm.ErrDescription, Windows.Forms.MessageBoxIcon.Exclamation)
                        Exit Try
                    End If
                End If

                If Len(s_NewTrigger) > 0 Then
                    Me.ShowDataOnFlds(s_NewTrigger, False, True)
                    s_NewTrigger = ""
                End If

                Dim dic As Dictionary(Of String, String)
                Dim strTrigger As String
                Dim sQueryFlds As String
                Dim s_TriggerDicFlds As String
                Dim s_lst As String

                '1.保存前产生自动码（带触发属性）
                If Not String.IsNullOrEmpty(m_oFillProp.fldsHasAutoIdBefsave) Then
                    dic = New Dictionary(Of String, String)
                    s_lst = ""
                    s_TriggerDicFlds = ""
                    ' dic is filled from the configured field list. An empty dic means nothing
                    ' qualifies, so CreBarcode and ShowBarcodes are skipped.
                    GetTriggerBarcodeOnFlds(m_oFillProp.fldsHasAutoIdBefsave, dic, s_lst)
                    If dic.Count > 0 Then
                        ' The dictionary is flattened into one delimited string. That string is
                        ' passed through GetFldSize before the barcodes are created.
                        s_TriggerDicFlds = ModESClient.JoinHash(dic, es_SymbolO, es_SymbolS, True)
                        If Not String.IsNullOrEmpty(s_TriggerDicFlds) Then
                            Call GetFldSize(s_TriggerDicFlds)
                        End If
                        If oEm.CreBarcode(KK, RtId, WftId, RcId, s_TriggerDicFlds) = False Then
                            If inBatchImport = True Then
                                m_err.SetError(oEm.ErrDescription)
                                Exit Try
                            Else
                                Call EchoMsgInExcel(oEm.ErrDescription, Windows.Forms.MessageBoxIcon.Exclamation)
                                Exit Try
                            End If
                        End If
                        Call ShowBarcodes()
                    End If
                End If


                '2.保存前产生条码(带触发属性)
                If reSave Then
                    If Not String.IsNullOrEmpty(m_oFillProp.fldsHasBarcodeBefSave) Then
                        dic = New Dictionary(Of String, String)
                        strTrigger = ""
                        sQueryFlds = ""
                        GetTriggerBarcodeOnFlds(m_oFillProp.fldsHasBarcodeBefSave, dic, strTrigger)
                        If dic.Count > 0 Then
                            sQueryFlds = ModESClient.JoinHash(dic, es_SymbolO, es_SymbolS, True)
                            If Not String.IsNullOrEmpty(sQueryFlds) Then
                                Call GetFldEmpty(sQueryFlds)
                            End If
                            If Not String.IsNullOrEmpty(sQueryFlds) Then
                                Call GetFldSize(sQueryFlds)
                            End If
                            If oEm.CreBarcode(KK, RtId, WftId, RcId, sQueryFlds) = False Then
                                If inBatchImport = True Then
                                    m_err.SetError(oEm.ErrDescription)
                                    Exit Try
                                Else
                                    Call EchoMsgInExcel(oEm.ErrDescription, Windows.Forms.MessageBoxIcon.Exclamation)
                                    Exit Try
                                End If
                            End If
                            Call ShowBarcodes()
                        End If
                    End If
                End If


                '根据绑定配置项获取新规则
                Call GetQryRules(IIf(m_bIsNew = True, Enum_esRuleOp.esro_Add, Enum_esRuleOp.esro_Modify))
                '保存前执行的自定义事件
                '数据校验-自定义事件
                If Not m_oRuleAgent.IsEmpty Then Me.Rule_Apply("", False, False, False, Nothing, Nothing, "", Nothing, "")

                If m_oTmpProp.CheckValid Then
                    ' A True result from ValidTmpSave is treated as a failed check, and
                    ' changedFldIds is included in the message.
                    If m_oOperator.ValidTmpSave(changedFldIds) Then
                        If inBatchImport = True Then
                            m_err.SetError(ErrorControl.GetErrMsg(ResourceControl.LoadResString(ESMSG.MSG_TmpValidateFalse), changedFldIds))
                            Exit Try
                        Else
                            Me.EchoMsgInExcel(ErrorControl.GetErrMsg(ResourceControl.LoadResString(ESMSG.MSG_TmpValidateFalse), changedFldIds), Windows.Forms.MessageBoxIcon.Exclamation)
                            Exit Try
                        End If

                    End If
                End If
            End If 'temporary
            '检测图片
            Dim s_NotExistPics As String = ""
            ' From here on the steps run for temporary saves too. A failed query aborts the save,
            ' with the error already set in m_err.
            If PreSave_NotExistPics(s_NotExistPics) = False Then
                Exit Try
            End If

            If Not String.IsNullOrEmpty(s_NotExistPics) Then
                ' The missing paths are listed one per line. Yes deletes their rows and continues;
                ' No aborts the save. The prompt is shown even during batch import.
                If ErrorControl.EchoMsg(ResourceControl.LoadResString(ESMSG.MSG_NotExistPicInTab, Replace(s_NotExistPics, ",", vbCrLf)), Windows.Forms.MessageBoxButtons.YesNo).Equals(DialogResult.Yes) Then

                    If Not PreSave_RemoveNotExistPics(s_NotExistPics) Then
                        Exit Try
                    End If
                Else
                    Exit Try
                End If
            End If
            ' Pictures, links and formats are gathered in this order before any database write.
            ' Each failure aborts the save.
            If Not PreSave_GetPics() Then
                Exit Try
            End If
            '实现附件字段等内容的复制或剪贴
            If Not PreSave_GetLinks() Then
                Exit Try
            End If
            '保存单元格样式（用来处理单元格中有控件，控件就是该单元格的内容）
            If Not PreSave_getFormat() Then
                Exit Try
            End If
            '先保存到本地库
            If Xl_2_localDb(False, inBatchImport) = False Then
                Exit Try
            End If

            If Xl_2_Db(False) = False Then
                Exit Try
            End If

            ' Only changed sign records are saved. Each takes the current RcId, its bound field
            ' ids, and the current values of those fields as ProtectContent. A save failure is
            ' raised and handled by the Catch blocks below.
            If m_oSignRcs IsNot Nothing AndAlso m_oSignRcs.Count > 0 Then
                Dim oRepository As New ESSignRcRepo
                oRepository.Connect(g_newConnState, "", "")
                For Each signRc As ESSignRcInfo In m_oSignRcs
                    If signRc.changed Then
                        signRc.RcId = Me.RcId
                        ' The table and field are looked up by prefix plus numeric id. The bound
                        ' ids come from the first standard entry of that field.
                        Dim oRtFld As ESRtField = Me.m_oTabs.Item(g_c_ForTblNamePre & CStr(signRc.RttId)).Fields.Item(g_c_ForFldNamePre & CStr(signRc.RtfId))
                        Dim bindRtfIds As String = (DirectCast(oRtFld.FldStdList.Item(0), ESRtFldStd)).FldSign.BindRtfIds
                        signRc.BindRtfIds = bindRtfIds
                        signRc.ProtectContent = g_oEMnew.GetSignFldsValues(Me.KK, Me.RtId, bindRtfIds)
                        If Not oRepository.Save(signRc) Then
                            Err.Raise(oRepository.ErrNumber, , oRepository.ErrDescription)
                        End If
                        ' Clearing the flag keeps a later save from writing the same record again.
                        signRc.changed = False
                    End If
                Next
            End If

            ' The not-null check runs last, after data is already written, and is skipped for
            ' temporary saves.
            If temporary = False AndAlso Me.ValidNotNull_(inBatchImport) = False Then
                Exit Try
            End If

            Return True

        Catch excl As COMException
            ' COM errors keep their own error code. Other exceptions are reported with -1.
            If (inBatchImport = True) Then
                m_err.SetError(excl.ErrorCode, excl.Message, "")
                Exit Try
            Else
                Err.Raise(excl.ErrorCode, , excl.Message)
                Exit Try
            End If

        Catch ex As Exception

            If (inBatchImport = True) Then
                m_err.SetError(ex.Message)
                Exit Try
            Else
                Err.Raise(-1, , ex.Message)
                Exit Try
            End If

        Finally
            ' Each restore step has its own Try, so a failure to re-protect still lets events be
            ' re-enabled, and neither failure escapes Finally.
            Try
                If bProtectBook Then
                    Me.ProtectBook(0)
                    bProtectBook = False
                End If
            Catch ex2 As Exception

            End Try

            Try
                If bDisableEvent Then
                    EnableEvent()
                    bDisableEvent = False
                End If
            Catch ex As Exception

            End Try

        End Try
    End Function

    ''' <summary>
    ''' Appends to notExistPics, comma-separated, each non-empty picture path from the local query
    ''' for the current KK whose file is missing. With no picture field it returns True at once and
    ''' leaves the list untouched. On an exception it sets m_err and returns the default False.
    ''' </summary>
    Private Function PreSave_NotExistPics(ByRef notExistPics As String) As Boolean
        If Not m_bHasPicFld Then
            Return True
        End If

        Try

            Dim cParams As New CLDBCommon.cESParams
            cParams.SetText(0, "KK", m_sKk)

            Dim rs As CLDBCommon.IESRecordset
            Dim sSql As String = ResourceControl.LoadResString(ESMSG.gc_SelExistPicSqlTemplate)
            Dim picPath As String
            rs = m_oDbaLocal.ExecQuery(sSql, cParams)
            Using rs
                While Not rs.eof
                    picPath = rs.Fields(0, "")
                    If Not String.IsNullOrEmpty(picPath) AndAlso Not System.IO.File.Exists(picPath) Then
                        PubFunc.AppItemToList(picPath, notExistPics, ",", False)
                    End If
                    rs.MoveNext()
                End While
            End Using

            Return True
        Catch ex As Exception
            m_err.SetError(ex, -1)

        End Try
    End Function

    ''' <summary>
    ''' Splits the comma list and runs one delete per path for the current KK. For example,
    ''' "a.jpg,b.jpg" gives two ExecSql calls. Parameters are reset at the same indexes on each
    ''' pass.
    ''' </summary>
    Private Function PreSave_RemoveNotExistPics(ByVal notExistPics As String) As Boolean
        If String.IsNullOrEmpty(notExistPics) Then
            Return True
        End If

        Try
            'rstype = 1  图片 2 附件
            Dim cParams As New CLDBCommon.cESParams
            Dim sSql As String = ResourceControl.LoadResString(ESMSG.gc_DelExistPicSqlTemplate)
            Dim picPath() As String
            picPath = notExistPics.Split(","c)

            For iCol As Integer = 0 To picPath.Length - 1
                cParams.SetText(0, "kk", m_sKk, False, False, Nothing)
                cParams.SetText(1, "rspath", picPath(iCol), False, False, Nothing)
                m_oDbaLocal.ExecSql(sSql, cParams, Nothing, False, Nothing)
            Next

            Return True
        Catch ex As Exception
            m_err.SetError(ex, -1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any listed field id (separated by es_SymbolS) belongs to a table
    ''' whose style is not simple. Ids with no matching field are ignored, and an empty input
    ''' returns False.
    ''' </summary>
    Private Function IsFldInDetailTable_(ByVal rtfIds As String) As Boolean
        If String.IsNullOrEmpty(rtfIds) Then
            Return False
        End If

        Dim arr As String()
        arr = Split(rtfIds, es_SymbolS)

        Dim i As Integer
        Dim f As XlField
        Dim tb As XlTable
        For i = 0 To UBound(arr)
            f = Me.m_oXlTabs.GetFld(CInt(arr(i)))
            If Not f Is Nothing Then
                tb = f.Parent
                If tb.Style <> CESEnum_TabStyle.simple Then
                    Return True
                End If
            End If
        Next

        Return False


    End Function

    ''' <summary>
    ''' Returns True when the first field of the query result is greater than zero. Any exception
    ''' returns False. Row and column detail tables whose data check fails are read from a session
    ''' temp table; its name is built from resource prefixes, the session id and the local name, and
    ''' it is read through a new accessor without the KK parameter. All other tables are read from
    ''' the local database filtered by KK.
    ''' </summary>
    Private Function ValidNotNull_DetailTable(ByVal t As XlTable) As Boolean
        Dim t_rs As CLDBCommon.IESRecordset = Nothing
        Try
            Dim cParams As New CLDBCommon.cESParams
            cParams.SetText(0, "KK", m_sKk)

            Dim bExecFromDb As Boolean = True
            Dim tblName As String = t.LocalName
            If t.Style = CESEnum_TabStyle.byRow OrElse t.Style = CESEnum_TabStyle.byCol Then  '行列式明细表也改为从数据库检测
                If Not Me.CheckDetailTableDataNum(t) Then
                    bExecFromDb = False
                    tblName = ResourceControl.LoadResString(ESMSG.gc_PreFixTableTemp) & g_newConnState.loginInfo.sesId & ResourceControl.LoadResString(ESMSG.gc_PreFixRTFlag) & t.LocalName
                End If
            End If
            If Not bExecFromDb Then
                Dim t_dbaLocal As CLDBCommon.IDBAccessor = DBHelper.CreateDba(g_newConnState)
                t_rs = t_dbaLocal.SelectTable(tblName, , Nothing)
            Else
                t_rs = m_oDbaLocal.SelectTable(t.LocalName, , cParams)
            End If
            Return t_rs.Fields(0) > 0
        Catch ex As Exception
            Return False
        Finally
            If t_rs IsNot Nothing Then t_rs.Dispose()
        End Try
    End Function

  ''' <summary>
  ''' Written as the value for base64Desc bindings in FileChange. No encoding is done there.
  ''' </summary>
  Private Const cstBase64Desc_NeedCompute As String = "Base64Code_NeedCompute"

  ''' <summary>
  ''' For each property binding of fld, computes a value from path and writes it into the first
  ''' table that holds target field "F" plus BindRtfId. The targets are collected and their triggers
  ''' fired once, on the single source cell, after all bindings are done.
  ''' </summary>
  Private Sub FileChange(ByVal fld As XlField, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByVal path As String, ByVal disp As String)
    If fld.PropBinds Is Nothing OrElse fld.PropBinds.Count = 0 Then Exit Sub
    Dim oTrgFlds As New Dictionary(Of String, String)
    Dim oTrgTabs As New Dictionary(Of String, String)
    Dim sTrgFlds As String = ""
    Dim sbTrgTabStyle As String = ""

    Dim objValue As Object
    Dim shTrg As Integer, rTrg As Integer, cTrg As Integer
    Dim fldTrg As XlField
    Dim Value As Object
    Dim oRng As XlRng
    Dim xlTabE As XlTable
    For Each oFldBind As ESRtFldPropBind In fld.PropBinds
      If oFldBind.Type = FldPropType.Extension Then
        Value = IO.Path.GetExtension(path)
      ElseIf oFldBind.Type = FldPropType.FileName Then
        Value = IO.Path.GetFileName(path)
        ' For example, "L12_report.pdf" has the base name "L12_report", which does not match, so
        ' the prefix is stripped to "report.pdf". A name of exactly "L12_.pdf" keeps its prefix.
        If Not Text.RegularExpressions.Regex.IsMatch(IO.Path.GetFileNameWithoutExtension(Value), "^L\d+_$") Then
          Value = Regex.Replace(Value, "^L\d+_", "")
        End If
        ' If disp is empty or equals the stripped name, the value is the name without extension;
        ' otherwise it is disp without its extension.
        Value = IIf(String.IsNullOrEmpty(disp) OrElse disp = Value, IO.Path.GetFileNameWithoutExtension(Value), IO.Path.GetFileNameWithoutExtension(disp))
      ElseIf oFldBind.Type = FldPropType.Size Then
        Dim oFileInfo As New IO.FileInfo(path)
        Value = oFileInfo.Length
      ElseIf oFldBind.Type = FldPropType.Time Then
        Dim oFileInfo As New IO.FileInfo(path)
        Value = oFileInfo.LastWriteTime
      ElseIf oFldBind.Type = FldPropType.Md5 Then
        Value = ComputeMd5(path, fld.IsMulti)
      ElseIf oFldBind.Type = FldPropType.base64Desc Then
        Value = cstBase64Desc_NeedCompute
      End If
      For jj As Integer = 1 To m_oXlTabs.Count
        xlTabE = m_oXlTabs.Item(jj)
        fldTrg = xlTabE.Item("F" & oFldBind.BindRtfId)
        If fldTrg Is Nothing Then Continue For
        shTrg = fldTrg.sheetId
        ' In a TabStyle_Col table the target uses the source row; in a TabStyle_Row table it uses
        ' the source column; otherwise it uses the field's own cell.
        rTrg = IIf(xlTabE.Style = CESEnum_TabStyle.TabStyle_Col, r, fldTrg.Rng.r1)
        cTrg = IIf(xlTabE.Style = CESEnum_TabStyle.TabStyle_Row, c, fldTrg.Rng.c1)
        objValue = g_oOperator.getValue2(shTrg, rTrg, cTrg)
        If oFldBind.Type = FldPropType.Time Then
          If IsNumeric(objValue) Then
            ' Excel can hold dates as OLE Automation numbers. Converting first lets the string
            ' comparison below match LastWriteTime.
            objValue = DateTime.FromOADate(objValue)
          End If
        End If
        If Not objValue Is Nothing Then
          ' An unchanged value skips both the write and trigger collection. Under Option Compare
          ' Text, a value that differs only in letter case counts as unchanged.
          If (CStr(objValue) = CStr(Value)) Then Exit For
        End If
        g_oOperator.setValue2(shTrg, rTrg, cTrg, Value)

        ''将目标对象，放到局部变量中，在Changed事件结束处理中，要进行同步处理
        GetTriggerObjs(xlTabE.LocalName, fldTrg, oTrgFlds, sTrgFlds, oTrgTabs, sbTrgTabStyle, "")
        ' Only the first table containing the target field is updated.
        Exit For
      Next
    Next
    oRng = New XlRng
    With oRng
      .sheetIdx = sh
      .r1 = r
      .r2 = r
      .c1 = c
      .c2 = c
    End With
    CreTriggerObjs(oTrgFlds, sTrgFlds, oTrgTabs, sbTrgTabStyle, True, oRng, True)
  End Sub
End Class
