' Prepares a case workbook for saving and checks its required fields. PreSave_gen unprotects the
' book and suspends events. Unless the save is temporary, it then applies save rules, validation
' circles, pre-save auto-numbering and barcode generation. It then applies pending shared-document
' updates, resolves missing pictures in the local case_pic table, and collects pictures, links and
' formats. Next it writes the workbook to the local DB and then to the database, and writes back
' changed signature records. Last comes ValidNotNull_, which sends each table to
' ValidNotNull_DetailTable, ValidNotNull_1_ or ValidNotNull_n_ and gathers their messages through
' ByRef strings. Errors go to m_err during batch import and to message boxes or Err.Raise
' otherwise, and protection and event state are restored in Finally.
Imports ESCore3

Imports ESCore3.Protocol
Imports CLDBCommon
Imports ObtaTor
Imports System.Runtime.InteropServices


Partial Class XlCaseBook
    Inherits XlBook

    '20100325 目前表格型单表使用
    '20140213 增加临时保存功能
    Friend Function PreSave_gen( _
                            Optional ByRef temporary As Boolean = False, _
                            Optional ByRef oEm As cESM = Nothing, _
                            Optional reSave As Boolean = False, _
                            Optional inBatchImport As Boolean = False _
                            ) As Boolean
        ' These flags hold what UnProtectBook and DisableEvent returned, so the Finally block
        ' restores only the state those calls reported changing.
        Dim bIsProtected As Boolean = False
        Dim bEnableEvent As Boolean = False
        Try
            ' The return value stays False, its default, on every Exit Try path, so only the last
            ' statement of the Try marks success. Resetting m_err first keeps an older error from
            ' being reported for this call.
            m_err.Reset()
            bIsProtected = UnProtectBook(False)
            bEnableEvent = DisableEvent()

            ' Checked after CreAutoIdBeforeSave; a non-empty value is shown on the fields and then
            ' cleared.
            Dim autoIdMst As String
            autoIdMst = ""

            Dim tmpValidMsg As String
            tmpValidMsg = ""
            Dim fldsHasAutoIdBefsaveNull As Boolean
            ' A temporary save skips rules, validation circles, auto-numbering and barcodes here,
            ' and also skips the required-field check near the end.
            If Not temporary Then
                ' The rule operation depends on m_bIsNew: a new case uses esop_01_Add and an
                ' existing one uses esop_03_Save.
                GetQryRules(IIf(m_bIsNew, Enum_esRuleOp.esop_01_Add, Enum_esRuleOp.esop_03_Save))
                If Not m_oRuleAgent.IsEmpty Then
                    Rule_Apply("", False, False, False, Nothing, Nothing, "", Nothing, "", True)
                End If
                If m_oTmpProp.CheckValid Then
                    ' A True result means invalid cells were circled and tmpValidMsg holds their
                    ' text. The save stops, reporting through m_err in batch import or a warning
                    ' box otherwise.
                    If m_oOperator.AddValidationCircles(tmpValidMsg) Then
                        If inBatchImport Then
                            m_err.SetError(ErrorControl.GetErrMsg(ResourceControl.LoadResString("R28608"), tmpValidMsg))
                        Else
                            EchoMsgInExcel(ErrorControl.GetErrMsg(ResourceControl.LoadResString("R28608"), tmpValidMsg), MessageBoxIcon.Warning)
                        End If
                        ' Exit Try leaves PreSave_gen False; the Finally block still reprotects
                        ' the book and re-enables events.
                        Exit Try
                    End If
                End If
                If m_oFillProp.fldIdsHasAutoIdBeforeSave <> "" Then
                    ' The flag is True only when no listed field resolves into a non-standard
                    ' (detail) table, and it is passed as the first argument of this early copy to
                    ' the local DB.
                    fldsHasAutoIdBefsaveNull = Not IsFldInDetailTable_(m_oFillProp.fldIdsHasAutoIdBeforeSave)
                    If Not Xl_2_localDb(fldsHasAutoIdBefsaveNull, False) Then
                        Exit Try
                    End If
                End If
                '20120807 保存时触发自动编号
                '自动编号采用双缓冲，在网络断开、待办审批等情况下，保存时触发自动编号需要接口统一兼容
                If Not oEm.CreAutoIdBeforeSave(KK, RtId, WftId, RcId, WiId, autoIdMst, "", 0) Then
                    If inBatchImport Then
                        m_err.SetError(oEm.ErrDescription)
                    Else
                        EchoMsgInExcel(oEm.ErrDescription, MessageBoxIcon.Warning)
                    End If
                    Exit Try
                End If
                ' Shows the numbers produced before save on their fields, then clears the string.
                If Len(autoIdMst) > 0 Then
                    ShowDataOnFlds(autoIdMst, False, True, False)
                    autoIdMst = ""
                End If
                '20150506 加入触发编号
                If Not String.IsNullOrEmpty(m_oFillProp.fldsHasAutoIdBefsave) Then
                    ' GetTriggerBarcodeOnFlds fills the dictionary for the listed fields, and
                    ' JoinHash flattens it into "key:value" pairs separated by ";". Barcodes are
                    ' requested only when at least one entry exists, and ShowBarcodes runs only
                    ' after CreBarcode succeeds.
                    Dim dicFldsWithBarStrs As New Dictionary(Of String, String)
                    Dim barcodeRule As String = ""
                    Dim barcodeFlds As String = ""
                    GetTriggerBarcodeOnFlds(m_oFillProp.fldsHasAutoIdBefsave, dicFldsWithBarStrs, barcodeRule)
                    If dicFldsWithBarStrs.Count > 0 Then
                        barcodeFlds = ModESClient.JoinHash(dicFldsWithBarStrs, ";", ":", True)
                        If Not String.IsNullOrEmpty(barcodeFlds) Then
                            GetFldSize(barcodeFlds)
                        End If
                        If Not oEm.CreBarcode(KK, RtId, WftId, RcId, barcodeFlds) Then
                            If inBatchImport Then
                                m_err.SetError(oEm.ErrDescription)
                            Else
                                EchoMsgInExcel(oEm.ErrDescription, MessageBoxIcon.Warning)
                            End If
                            Exit Try
                        End If
                        ShowBarcodes()
                    End If
                End If
                If reSave AndAlso Not String.IsNullOrEmpty(m_oFillProp.fldsHasBarcodeBefSave) Then
                    '再次保存，需要查看哪些字段上之前有条码，且是保存后触发的，如果现在的值不为空，值变化，需要修改条码的对应字段
                    '全为空时保存时，值没有变化，但是需要触发保存条码
                    Dim dicFldsWithBarStrs As New Dictionary(Of String, String)
                    Dim barcodeRule As String = ""
                    Dim barcodeFlds As String = ""
                    GetTriggerBarcodeOnFlds(m_oFillProp.fldsHasBarcodeBefSave, dicFldsWithBarStrs, barcodeRule)
                    If dicFldsWithBarStrs.Count > 0 Then
                        '此处获取的是，原来编了条码值，且是在保存后触发自动编号的字段，遍历这些字段看是否有值
                        barcodeFlds = ModESClient.JoinHash(dicFldsWithBarStrs, ";", ":", True)
                        If Not String.IsNullOrEmpty(barcodeFlds) Then
                            ' On a re-save, GetFldEmpty and then GetFldSize are applied to the
                            ' field list before CreBarcode runs, each only while the string is
                            ' non-empty.
                            GetFldEmpty(barcodeFlds)
                        End If
                        If Not String.IsNullOrEmpty(barcodeFlds) Then
                            GetFldSize(barcodeFlds)
                        End If
                        If Not oEm.CreBarcode(KK, RtId, WftId, RcId, barcodeFlds) Then
                            If inBatchImport Then
                                m_err.SetError(oEm.ErrDescription)
                            Else
                                EchoMsgInExcel(oEm.ErrDescription, MessageBoxIcon.Warning)
                            End If
                            Exit Try
                        End If
                        ShowBarcodes()
                    End If
                End If
            End If
            If EnableShareDoc Then
                ' Fetches the shared-document update stack for this case since OpenTime. A Nothing
                ' result is turned into a raised error that the handlers below catch, and an empty
                ' stack is skipped.
                Dim oRepo As New ESShareDocRepo
                oRepo.Connect(g_newConnState, "", "", "")
                Dim updStack = oRepo.GetUpdStack(RcId, OpenTime)
                If updStack Is Nothing Then
                    Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
                End If
                If updStack.Count > 0 Then
                    For idxUpd = 0 To updStack.Count - 1
                        '20080427 只应用未应用的更新
                        If m_oUpdStackApplyed.Contains(updStack.Item(idxUpd).UpdId) Then Continue For
                        ApplyUpdStack(updStack.Item(idxUpd).UpdId, updStack.Item(idxUpd).UpdStack)
                    Next
                End If
            End If
            ' A missing-picture list comes back comma-separated. Answering Yes blanks those paths
            ' in case_pic, while No or a failed query ends the save.
            Dim notExistPics As String = ""
            If Not PreSave_NotExistPics(notExistPics) Then
                Exit Try
            End If
            If Not String.IsNullOrEmpty(notExistPics) Then
                Dim rlt = ErrorControl.EchoMsg(ResourceControl.LoadResString("R28629", "表单中含有不存在的图片，是否删除？"), MessageBoxButtons.YesNo)
                If rlt.Equals(DialogResult.Yes) Then
                    If Not PreSave_RemoveNotExistPics(notExistPics) Then
                        Exit Try
                    End If
                Else
                    Exit Try
                End If
            End If
            ' Pictures, links and formats are gathered before the workbook is copied, and a
            ' failure in any of them stops the save before any data is written.
            If Not PreSave_GetPics() Then
                Exit Try
            End If
            If Not Me.PreSave_GetLinks() Then
                Exit Try
            End If
            If Not Me.PreSave_getFormat() Then
                Exit Try
            End If
            'xlBook->localDB
            If Not Xl_2_localDb(False, inBatchImport) Then
                Exit Try
            End If
            'localDB->db
            If Not Xl_2_Db(False) Then
                Exit Try
            End If
            '20110224 签名算法回写独立
            If m_oSignRcs IsNot Nothing AndAlso m_oSignRcs.Count > 0 Then
                Dim oSignRcRepo As New ESSignRcRepo
                oSignRcRepo.Connect(g_newConnState, "", "")
                For Each oSignRcInfo In m_oSignRcs
                    If Not oSignRcInfo.changed Then Continue For

                    oSignRcInfo.RcId = RcId
                    Dim fld = m_oTabs.Item("T" & oSignRcInfo.RttId).Fields.Item("F" & oSignRcInfo.RtfId)
                    Dim bindRtfIds = fld.FldStdList(0).FldSign.BindRtfIds
                    oSignRcInfo.BindRtfIds = bindRtfIds
                    oSignRcInfo.ProtectContent = g_oEMnew.GetSignFldsValues(KK, RtId, bindRtfIds)
                    ' A failed save raises the repository error and leaves changed True, so a
                    ' later save retries that record. Records saved before it in the loop have
                    ' already been reset.
                    If Not oSignRcRepo.Save(oSignRcInfo) Then
                        Err.Raise(oSignRcRepo.ErrNumber, , oSignRcRepo.ErrDescription)
                    End If
                    oSignRcInfo.changed = False
                Next
            End If

            ' Required-field validation runs last and reports its own message. It is skipped for
            ' temporary saves.
            If temporary = False AndAlso ValidNotNull_(inBatchImport) = False Then
                Exit Try
            End If

            PreSave_gen = True
        Catch Ex As COMException
            If inBatchImport Then
                m_err.SetError(Ex.ErrorCode, Ex.Message, "")
            Else
                Err.Raise(Ex.ErrorCode, , Ex.Message)
            End If
        Catch Ex As Exception
            If inBatchImport Then
                m_err.SetError(Ex.Message)
            Else
                Err.Raise(-1, , Ex.Message)
            End If
        Finally
            ' Each restore step has its own Try so that a failure while reprotecting cannot stop
            ' events being re-enabled; errors in either step are discarded.
            Try
                If bIsProtected Then
                    ProtectBook(0)
                    bIsProtected = False
                End If
            Catch ex2 As Exception

            End Try
            Try
                If bEnableEvent Then
                    EnableEvent()
                    bEnableEvent = False
                End If
            Catch ex2 As Exception

            End Try
        End Try
    End Function
    ''' <summary>
    ''' With no picture field the function returns True and leaves the list unchanged. Otherwise it
    ''' reads every case_pic path for this kk, skips empty paths, and appends each path that is
    ''' missing on disk to the comma-separated list. For example, stored paths a.jpg and b.jpg with
    ''' only b.jpg missing yield "b.jpg". A query error is recorded in m_err and the function
    ''' returns False.
    ''' </summary>
    Private Function PreSave_NotExistPics(ByRef notExistPics As String) As Boolean
        Dim pics As String
        Dim strSql As String
        Dim oRs As IESRecordset
        Dim oParams As cESParams
        '在过滤不存在的图片名称时，将不存在的图片路径暂存，后续根据路径删除图片
        If Not m_bHasPicFld Then
            PreSave_NotExistPics = True
            Exit Function
        End If
        Try
            oParams = New cESParams
            oParams.SetText(0, "kk", KK)

            strSql = "select path from case_pic where kk=?"
            oRs = m_oDbaLocal.ExecQuery(strSql, oParams, "")
            ' Using disposes the recordset even when the loop throws.
            Using oRs
                While Not oRs.eof
                    pics = oRs.fields(0)
                    If Not String.IsNullOrEmpty(pics) Then
                        If Not IO.File.Exists(pics) Then
                            AppItemToList(pics, notExistPics, ",", False)
                        End If
                    End If
                    oRs.MoveNext()
                End While
            End Using
            PreSave_NotExistPics = True
        Catch Ex As Exception
            m_err.SetError(Ex)
        End Try
    End Function
    ''' <summary>
    ''' Blanks the picture path but keeps the row. An empty list returns True without touching the
    ''' database.
    ''' </summary>
    Private Function PreSave_RemoveNotExistPics(notExistPics As String) As Boolean
        Dim aryPic() As String
        Dim sqlUpdate As String
        Dim oParams As cESParams
        If String.IsNullOrEmpty(notExistPics) Then
            PreSave_RemoveNotExistPics = True
            Exit Function
        End If
        Try
            '将case_pic表中照片路径置空
            oParams = New cESParams
            sqlUpdate = "update case_pic set path='' where kk=? and path=?"
            ' The list is split on commas, matching how PreSave_NotExistPics built it. Each path
            ' gets its own UPDATE, with parameters 0 and 1 overwritten on the same cParams object
            ' each pass. An error is recorded in m_err and the function returns False.
            aryPic = notExistPics.Split(",")
            Dim i As Integer
            For i = 0 To aryPic.Length - 1
                oParams.SetText(0, "kk", m_sKk)
                oParams.SetText(1, "path", aryPic(i))
                m_oDbaLocal.ExecSql(sqlUpdate, oParams)
            Next
            PreSave_RemoveNotExistPics = True
        Catch Ex As Exception
            m_err.SetError(Ex, -1)
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any listed field id resolves to a field whose parent table is not
    ''' G1_Stand. Ids that resolve to no field are skipped, and an empty list returns False. For
    ''' example, "12,15", with 12 in a standard table and 15 in a grid table, returns True.
    ''' PreSave_gen negates this result.
    ''' </summary>
    Private Function IsFldInDetailTable_(ByVal rtfIds As String) As Boolean
        Dim AryRtfids() As String
        Dim idx As Integer
        Dim oxlTab As XlTable
        Dim oXlFld As XlField

        If String.IsNullOrEmpty(rtfIds) Then Return False

        AryRtfids = Split(rtfIds, ",")
        For idx = 0 To UBound(AryRtfids)
            oXlFld = m_oXlTabs.GetFld(AryRtfids(idx))
            If oXlFld IsNot Nothing Then
                oxlTab = oXlFld.Parent
                If oxlTab.Style <> CESEnum_TabStyle.G1_Stand Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' 单独校验明细表存在不（暂定数据量，自由行100000，固定行 流水行10000），先简单实现（未考虑字段是否必填）
    ''' </summary>
    Private Function ValidNotNull_DetailTable(ByVal t As XlTable) As Boolean
        Dim rn As IESRecordset
        Try


            ' Counts this table's rows. For G3 and G4 tables that fail CheckDetailTableDataNum,
            ' the count comes from the session-prefixed table "S"&sesId&"_"&LocalName through a
            ' new database accessor, with no kk parameter. Every other case counts the local table
            ' for this kk.
            Dim oParams = New cESParams
            oParams.SetText(0, "kk", KK)
            Dim isEnoughData As Boolean = True
            Dim DetailTableLocalName As String = t.LocalName
            If t.Style = CESEnum_TabStyle.G3_HStandOrder OrElse t.Style = CESEnum_TabStyle.G4_VStandOrder Then
                If Not CheckDetailTableDataNum(t) Then
                    isEnoughData = False
                    DetailTableLocalName = "S" + g_newConnState.loginInfo.sesId + "_" + t.LocalName
                End If
            End If
            If Not isEnoughData Then
                Dim oDba As IDBAccessor
                oDba = DBHelper.CreateDba(g_newConnState, "")
                rn = oDba.SelectTable(DetailTableLocalName, "count(*)")
            Else
                rn = m_oDbaLocal.SelectTable(t.LocalName, "count(*)", oParams)
            End If
            ' True only when the count is above zero. Any exception returns False, so a failed
            ' count makes a required table fail the check.
            Return rn.fields(0) > 0
        Catch ex As Exception
            Return False
        Finally
            ' The Finally block disposes the recordset whichever branch produced it.
            Using rn
            End Using
        End Try
    End Function

    Private Function ValidNotNull_(Optional ByVal inBatchImport As Boolean = False) As Boolean
        Dim oTmpTab As XlTable
        Dim idxTab As Integer
        Dim idx As Integer
        Dim oxlFld As XlField
        Dim ors_cnt As IESRecordset
        Dim countFld As Integer
        Dim msg As String = ""
        Dim msg_err As String = ""
        Dim tabNotNullPrompt As String = ""
        Dim firstHideOrLockFld As XlField = Nothing
        Dim tabProtectName As String

        Try
            ' Starts as True, and any failing table or field sets it to False. tabProtectName
            ' collects plain field names for one table at a time, and msg collects custom
            ' notNullPrompt texts.
            ValidNotNull_ = True
            For Each oTmpTab In m_oXlTabs
                tabProtectName = ""
                idxTab = oTmpTab.SheetId
                '20150624 1、单表对应明细表,数据量未超过报表定义上限，执行查库效率逻辑
                '2、单表对应明细表,数据量超过报表定义上限，读库，效率可能会变低
                If oTmpTab.Required = True AndAlso ValidNotNull_DetailTable(oTmpTab) = False Then
                    ValidNotNull_ = False
                    Dim ShowMsg As String = XlFunc.RngAddress(oTmpTab.Rng.r1, oTmpTab.Rng.c1, oTmpTab.Rng.r2, oTmpTab.Rng.c2)
                    ShowMsg = m_oOperator.sheetName(idxTab) & ": " & oTmpTab.TabName & "(" & ShowMsg & ")"
                    If tabNotNullPrompt = "" Then
                        tabNotNullPrompt = ShowMsg
                    Else
                        tabNotNullPrompt &= vbCrLf + ShowMsg
                    End If
                    Continue For
                End If
                countFld = oTmpTab.FieldNum
                For idx = 1 To countFld
                    oxlFld = oTmpTab(idx)
                    If oxlFld.notNull = False Then Continue For
                    Dim rnrng$ = "*", cnrng$ = "*"
                    ' A condition makes the field's requirement conditional. If the result's first
                    ' column is not "rn", a zero count means the condition is off and the field is
                    ' skipped. If the first column is "rn", the result lists target rows: no rows
                    ' skips the field, and otherwise column 0 is joined into rnrng and column 1
                    ' into cnrng. The recordset is rewound before column 1 is read. "*" means no
                    ' restriction.
                    If Not String.IsNullOrEmpty(oxlFld.notNullCondSpec) Then
                        ors_cnt = m_oRuleAgent.ApplySimple(oxlFld.notNullCondSpec, 0, 1, "", "", m_sRtId, m_sKk, Nothing, oxlFld.notNullCondDistinct)

                        Using ors_cnt
                            If ors_cnt.fieldName(0) <> "rn" Then
                                If ors_cnt.fieldsInt(0) = 0 Then
                                    Continue For
                                End If
                            Else
                                If ors_cnt.eof Then Continue For
                                rnrng = DBHelper.LinkFldValue(ors_cnt, 0)
                                ors_cnt.MoveFirst()
                                cnrng = DBHelper.LinkFldValue(ors_cnt, 1)
                            End If
                        End Using
                    End If
                    ' Standard single-record tables are checked by ValidNotNull_1_, which ignores
                    ' rnrng and cnrng. All other styles go through ValidNotNull_n_ with those
                    ' ranges.
                    If oTmpTab.Style = CESEnum_TabStyle.G1_Stand Then
                        If ValidNotNull_1_(oTmpTab, oTmpTab(idx), msg, tabProtectName) = False Then
                            ValidNotNull_ = False
                            ' Records the first failing field whose range is not hidden and which
                            ' is not locked. Focus moves there after the message is shown.
                            If firstHideOrLockFld Is Nothing And Not m_oOperator.IsRngHidden(oxlFld.sheetId, oxlFld.Rng.r1, oxlFld.Rng.c1, oxlFld.Rng.r2, oxlFld.Rng.c2) And oxlFld.isLock = False Then
                                firstHideOrLockFld = oTmpTab(idx)
                            End If
                        End If
                    Else
                        If ValidNotNull_n_(oTmpTab, oTmpTab(idx), msg, tabProtectName, rnrng, cnrng) = False Then
                            ValidNotNull_ = False
                            If firstHideOrLockFld Is Nothing And Not m_oOperator.IsRngHidden(oxlFld.sheetId, oxlFld.Rng.r1, oxlFld.Rng.c1, oxlFld.Rng.r2, oxlFld.Rng.c2) And oxlFld.isLock = False Then
                                firstHideOrLockFld = oTmpTab(idx)
                            End If
                        End If
                    End If
                    ' Once a custom notNullPrompt has been collected, checking stops at once,
                    ' because that prompt alone becomes the whole message.
                    If ValidNotNull_ = False And Len(msg) > 0 Then
                        Exit For
                    End If
                Next
                If ValidNotNull_ = False And Len(msg) > 0 Then
                    Exit For
                End If
                ' Plain field failures add one line per table, built from resource R28638 with the
                ' sheet name and the comma-separated field list.
                If ValidNotNull_ = False And Len(tabProtectName) > 0 Then
                    If Len(msg_err) > 0 Then
                        msg_err &= vbCrLf
                    End If
                    msg_err &= ErrorControl.GetErrMsg(ResourceControl.LoadResString("R28638", "@ 上以下字段必填: @ 。"), m_oOperator.sheetName(idxTab), tabProtectName)
                End If
            Next
            ' The message is chosen in order: a custom prompt replaces everything; otherwise the
            ' per-table lines are followed, after a blank line, by the empty-table lines and
            ' resource 28626.
            If ValidNotNull_ = False Then
                If Len(msg) > 0 Then
                    msg_err = msg
                Else
                    If Not String.IsNullOrEmpty(tabNotNullPrompt) Then
                        msg_err &= vbCrLf & vbCrLf & tabNotNullPrompt & vbCrLf & ResourceControl.LoadResString(28626)
                    End If
                End If
                If inBatchImport Then
                    m_err.SetError(msg_err)
                Else
                    EchoMsgInExcel(msg_err, MessageBoxIcon.Warning)
                End If
                ' Besides moving focus, the toolbar is updated for the focused field's control
                ' type. FillDateNow is enabled for calendars that show a fill date, and FillLink
                ' for links, with a radio/checkbox entry for the list and checkbox types.
                ' FillPicture is enabled for upload-picture fields outside the ES_Plat host, only
                ' for QR-code use when the field is a 2D barcode, and never for signatures.
                If firstHideOrLockFld IsNot Nothing Then
                    m_oOperator.SetRangeFocus(firstHideOrLockFld.sheetId, firstHideOrLockFld.Rng.r1, firstHideOrLockFld.Rng.c1, firstHideOrLockFld.Rng.r2, firstHideOrLockFld.Rng.c2)
                    With m_oOperator
                        .CustomUIMenuState(CESEnum_MenuPara.FillDateNow, firstHideOrLockFld.CtlType = CESxlEnum_ctlType.t_calendar AndAlso firstHideOrLockFld.ShowFillDate)
                        .CustomUIMenuState(CESEnum_MenuPara.FillPicture, firstHideOrLockFld.CtlType = CESxlEnum_ctlType.uploadPic AndAlso AppInstance.Host <> CESEnum_ClientHostType.ES_Plat _
                                       AndAlso If(firstHideOrLockFld.is2dBarcode, (firstHideOrLockFld.m_oFldStdList.Count > 0 AndAlso firstHideOrLockFld.m_oFldStdList.Item(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.UseForQRCode), If(firstHideOrLockFld.isSignature, False, True)))
                        .CustomUIMenuState(CESEnum_MenuPara.FillLink, firstHideOrLockFld.CtlType = CESxlEnum_ctlType.link)
                        .CustomUIMenuState(CESEnum_MenuPara.FillRadioCheckBox, firstHideOrLockFld.CtlType = CESxlEnum_ctlType.chkboxlist OrElse firstHideOrLockFld.CtlType = CESxlEnum_ctlType.radiolist OrElse firstHideOrLockFld.CtlType = CESxlEnum_ctlType.chkbox)
                        .invalidateToolBar()
                    End With
                End If
            Else
                ValidNotNull_ = True
            End If
        Catch ex As Exception
            ' An unexpected error fails the check and is recorded in m_err without a message box.
            ValidNotNull_ = False
            m_err.SetError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Counts this kk's rows whose column is null, '' or a lone non-breaking space (ChrW(160)). The
    ''' field passes only when that count is zero, and a query error is treated as a failure.
    ''' </summary>
    Private Function ValidNotNull_1_(ByRef t As XlTable, ByRef fld As xlField, ByRef msg As String, ByRef fldMsg As String) As Boolean
        Dim ors As IESRecordset = Nothing
        Dim sqlv As String
        Dim notNull As Boolean
        Const c_emptyChar As String = ChrW(160)

        Try
            Dim oParams As New cESParams
            oParams.SetText(0, "kk", m_sKk)
            sqlv = "select count(*) from " & t.LocalName & " where kk=? and "
            sqlv &= " (@fld is null or @fld='' or @fld='" + c_emptyChar + "') "
            ' Every @fld placeholder takes the column name, so "f3" gives "(f3 is null or f3='' or
            ' f3=' ')", where the final literal is the non-breaking space.
            sqlv = Replace(sqlv, "@fld", fld.localName)
            ors = m_oDbaLocal.ExecQuery(sqlv, oParams)
            notNull = (ors.fields(0, 0) = 0)
        Catch Ex As Exception
            notNull = False
        Finally
            Using ors
            End Using
        End Try
        ' On failure, a field with a notNullPrompt adds that prompt to msg on a new line. Any
        ' other field adds "name(range)" to fldMsg, separated by commas.
        If notNull Then
            '20120705 根据rtffields.notNullPrompt信息作必填控制
        ElseIf Len(fld.notNullPrompt) > 0 Then
            If Len(msg) > 0 Then
                msg += vbCrLf
            End If
            msg &= fld.notNullPrompt
        Else
            If Len(fldMsg) > 0 Then
                fldMsg &= ","
            End If
            fldMsg &= fld.fldName & "(" & XlFunc.RngAddress(fld.Rng.r1, fld.Rng.c1, fld.Rng.r2, fld.Rng.c2) & ")"
        End If
        Return notNull
    End Function
    ''' <summary>
    ''' 表格型数据非空校验
    ''' </summary>
    ''' <param name="t">表格型的表，包括流水行、固定行、自由行</param>
    ''' <param name="fld">字段</param>
    ''' <param name="msg">消息：保存失败提示的错误</param>
    ''' <param name="fldMsg">消息：保存失败的字段信息</param>
    Private Function ValidNotNull_n_(ByRef t As XlTable, ByRef fld As xlField, ByRef msg As String, ByRef fldMsg As String, _
                                     Optional ByVal rnrng As String = "*", Optional ByVal cnrng As String = "*") As Boolean
        ' Returns True only when no empty cells are found; a failed query passes its error on
        ' to the caller.
        Dim ors As IESRecordset = Nothing
        Dim sqlv As String

        Try
            ' G3 and G4 tables that fail CheckDetailTableDataNum are read from the
            ' session-prefixed table in the database instead of the local DB.
            Dim isEnoughData As Boolean = True
            Dim DetailTableLocalName As String = t.LocalName
            If t.Style = CESEnum_TabStyle.G3_HStandOrder OrElse t.Style = CESEnum_TabStyle.G4_VStandOrder Then
                If Not CheckDetailTableDataNum(t) Then
                    isEnoughData = False
                    DetailTableLocalName = "S" + g_newConnState.loginInfo.sesId + "_" + t.LocalName
                End If
            End If
            Dim oParams As New cESParams
            oParams.SetText(0, "kk", m_sKk)
            Dim idxFld As Integer
            Dim stfRange As String = ""
            Dim idxCol As Integer
            ' G2_HStand tables return rn and cn so that both the row and column offsets are known.
            ' All other styles return only rn.
            If t.Style <> CESEnum_TabStyle.G2_HStand Then
                sqlv = "select rn from " & DetailTableLocalName & " where kk=? and "
                '日期型的非空只验证null
                If Not isEnoughData Then
                    If fld.BaseType = CESEnum_BaseType.DateTime Then
                        sqlv &= " (@fld is null) order by rn "
                    ElseIf fld.BaseType = CESEnum_BaseType.Numeric Then
                        sqlv &= " (@fld is null or @fld='') order by rn "
                    Else
                        Dim emptyChar As String = ChrW(160)
                        sqlv &= " (@fld is null or @fld='' or @fld='" + emptyChar + "') order by rn "
                    End If
                Else
                    ' Locally, a conditional row list limits the check to those rn values.
                    If rnrng <> "*" Then
                        sqlv &= "rn in (" & rnrng & ") and "
                    End If
                    Dim emptyChar As String = ChrW(160)
                    sqlv &= " (@fld is null or @fld='' or @fld='" + emptyChar + "') order by rn "
                End If

            Else
                sqlv = "select rn,cn from " & DetailTableLocalName & " where kk=? and "
                '日期型只验证空
                If Not isEnoughData Then
                    If fld.BaseType = CESEnum_BaseType.DateTime Then
                        sqlv &= " (@fld is null) order by rn,cn "
                    ElseIf fld.BaseType = CESEnum_BaseType.Numeric Then
                        sqlv &= " (@fld is null or @fld='') order by rn,cn "
                    Else
                        Dim emptyChar As String = ChrW(160)
                        sqlv &= " (@fld is null or @fld='' or @fld='" + emptyChar + "') order by rn,cn "
                    End If
                Else
                    ' For G2 tables the local filter is applied only when both rnrng and cnrng are
                    ' restricted.
                    If rnrng <> "*" AndAlso cnrng <> "*" Then
                        sqlv &= "rn in (" & rnrng & ") and cn in (" & cnrng & ") and "
                    End If
                    Dim emptyChar As String = ChrW(160)
                    sqlv &= " (@fld is null or @fld='' or @fld='" + emptyChar + "') order by rn,cn "
                End If
            End If
            sqlv = Replace(sqlv, "@fld", fld.LocalName)
            Dim oDba As IDBAccessor
            If Not isEnoughData Then
                oDba = DBHelper.CreateDba(g_newConnState, "")
                ors = oDba.ExecQuery(sqlv, oParams)
            Else
                ors = m_oDbaLocal.ExecQuery(sqlv, oParams)
            End If
            ' No matching rows means every checked cell has a value. Otherwise the return value
            ' stays False.
            If ors.rowCount = 0 Then
                ValidNotNull_n_ = True
            Else
                '20120705 根据rtffields.notNullPrompt信息作必填控制
                If Len(fld.notNullPrompt) > 0 Then
                    If Len(msg) > 0 Then
                        msg += vbCrLf
                    End If
                    msg &= fld.notNullPrompt
                Else
                    ' Each rn becomes a zero-based offset from the field's top-left cell. With
                    ' r1=5 and c1=2, rn=3 gives row 7, column 2 in G3 and row 5, column 4 in G4.
                    ' Other styles offset the row by rn and the column by cn, which stays 0 when
                    ' only rn is returned.
                    While ors.eof = False
                        If Len(stfRange) > 0 Then
                            stfRange &= ","
                        End If
                        idxFld = ors.fields(0, 1) - 1
                        If t.Style = CESEnum_TabStyle.G2_HStand Then
                            idxCol = ors.fields(1, 1) - 1
                        End If
                        If t.Style = CESEnum_TabStyle.G3_HStandOrder Then
                            stfRange &= XlFunc.RngAddress(fld.Rng.r1 + idxFld, fld.Rng.c1, 0, 0)
                        ElseIf t.Style = CESEnum_TabStyle.G4_VStandOrder Then
                            stfRange &= XlFunc.RngAddress(fld.Rng.r1, fld.Rng.c1 + idxFld, 0, 0)
                        Else
                            stfRange &= XlFunc.RngAddress(fld.Rng.r1 + idxFld, fld.Rng.c1 + idxCol, 0, 0)
                        End If
                        ors.MoveNext()
                    End While
                    If Len(fldMsg) > 0 Then
                        fldMsg &= ","
                    End If
                    fldMsg &= fld.fldName & "(" & stfRange & ")"
                End If
            End If
        Catch Ex As Exception
            ' The exception is rethrown to ValidNotNull_, which reports it through m_err. The
            ' Finally block still disposes the recordset.
            Throw
        Finally
            Using ors
            End Using
        End Try
    End Function
End Class
