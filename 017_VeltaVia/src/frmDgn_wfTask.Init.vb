' Fills the workflow-task dialog's controls from the task being edited, using the task type held
' in m_iTaskType to decide what gets built. InitLoad picks the Init routines for that type, and
' the Edit routines copy values from m_oWfTask into the controls. Those Edit routines select
' entries by ItemData in combos that the Init routines fill, so the Init routines have to run
' first. The task type handler rebuilds the tab pages and disables and unchecks options that do
' not apply. The routines share m_oWfTask, m_oWftFlds, m_oRepo and m_iTaskType. Option Compare
' Text makes string comparisons and InStr in this file case-insensitive.
Option Compare Text

Partial Friend Class frmDgn_wfTask
    Inherits BaseDialogForm

    ''' <summary>
    ''' 初始加载参数设置
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitLoad()

        ' Type 2 gets a single task-type entry, permission setup and the data-transfer grid, with
        ' no deadline, field or operation setup. Every other type gets entries 0 and 1 plus
        ' deadline, field and operation setup, and permissions are initialised only for type 0.
        If (m_iTaskType = 2) Then '子流程
            Me.cboTaskType.AddItem(2, ResourceControl.LoadResString(""), True) '"子流程"
            Call InitAuth()
            Call InitDataTran()

        Else
            Me.cboTaskType.AddItem(0, ResourceControl.LoadResString(""), True)
            Me.cboTaskType.AddItem(1, ResourceControl.LoadResString(""), True)
            Call InitDeadLine()
            If (m_iTaskType = 0) Then
                Call InitAuth()
            End If
            Call InitFld()
            Call InitOp()
        End If

        ' Binds the search box to the field grid that InitFld fills, and hides its result area
        ' until a search runs.
        Me.uo_EffectSearchBox.Grid = Me.grdFlds
        Me.uo_EffectSearchBox.HideResult()
        Me.cboTaskType.ItemData = m_iTaskType

        ' Loads the template identified by m_sRtId to read its UseWfPrintRead flag. This is the
        ' last step of InitLoad, so the template flag narrows whatever enablement the task-type
        ' handler gave the print-read box. Type 2 always leaves the box disabled.
        Dim oTmp As cTmp
        With New cTmpRepo
            .Connect(g_newConnState, "", "")
            oTmp = .GetOne(m_sRtId, CESEnum_KeyName.ById, False)
        End With
        Me.chkPrintRead.Enabled = oTmp.Prop.UseWfPrintRead And Not (m_iTaskType = 2)
    End Sub

    ''' <summary>
    ''' 编辑虚拟类通用属性
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EditGeneral()
        With m_oWfTask
            Me.txtTaskName.Text = .TName
            Me.chkReadOnly.Checked = .IfReadOnly
            Me.chkSendBack.Checked = .CanReturn
            ' Only FromLast and FromFirst select a radio button, so any other ReturnType leaves
            ' both unchecked.
            Me.rdoSender.Checked = (.ReturnType = CESEnum_wfTaskReturnType.FromLast)
            Me.rdoStarter.Checked = (.ReturnType = CESEnum_wfTaskReturnType.FromFirst)
            ' A read-only task shows an empty save caption and prompt. The checkboxes on the next
            ' lines still reflect the stored values, so a read-only task with a saved caption
            ' shows the box checked next to an empty text.
            Me.txtSaveCaption.Text = IIf(.IfReadOnly, "", .SaveCaption)
            Me.txtSavePrompt.Text = GetSavePrompt(IIf(.IfReadOnly, "", .SavePrompt), True)
            Me.chkSaveCaption.Checked = (.SaveCaption <> "")
            Me.chkSavePrompt.Checked = (.SavePrompt <> "")
            Me.chkQuickOpen.Checked = .QuickOpen
            Me.chkCommitByData.Checked = .CommitByData
            Me.chkLogout.Checked = .LogoutAfterCommit
            Me.chkSaveRetData.Checked = .SaveRetData
            Me.chkBackData.Checked = .BackData
            Me.chkNoTempSave.Checked = .NoTempSave
            Me.chkPrint.Checked = .PrtEnabled
            Me.chkPrintRead.Checked = .PrtReadEnabled
            Me.chkBatchDealWi.Checked = .CanBatchDealWi
        End With
    End Sub

    ''' <summary>
    ''' 编辑权限设置
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EditAuth()
        Dim oAuth As New cWftAuth
        Dim sIds() As String
        Dim i As Integer
        Dim j As Integer
        Dim rdo As RadioButton
        Dim oWftAuthScope As CESType_wftAuthScope
        Dim sFldIds As String = ""

        oAuth = m_oWfTask.Auth

        ' The task's own permission object is read from here on.
        With (oAuth)
            '基本设置
            Me.cboAuthType.ItemData = .AuthType
            Me.chkExceptCom.Checked = .ExceptCom
        End With

        '角色
        If (oAuth.AuthType <> CESEnum_wfAuthType.AuthByCom) Then
            For i = 0 To (oAuth.Scopes.Count() - 1)
                oWftAuthScope = oAuth.Scopes.Item(i)
                With oWftAuthScope
                    Select Case (.ScopeType)
                        Case CESEnum_wfScopeType.AuthByRole
                            Me._chkAuthType_0.Checked = True
                            Me.txtRoleNames.Text = .RoleDisp

                        Case CESEnum_wfScopeType.AuthByStep
                            Me._chkAuthType_1.Checked = True
                            Me.cboActorType.ItemData = .ActorType

                            ' Relation is a string of digit codes, and each value j from 0 to 3
                            ' goes to the egRelation case equal to j, whose checkbox is checked
                            ' when digit j appears in Relation. For example, "13" checks the boxes
                            ' whose egRelation values are 1 and 3.
                            For j = 0 To 3
                                Select Case (j)
                                    Case egRelation.SameDept
                                        Me._chkRelation_0.Checked = (InStr(1, .Relation, j, CompareMethod.Text) > 0)
                                    Case egRelation.UpDept
                                        Me._chkRelation_1.Checked = (InStr(1, .Relation, j, CompareMethod.Text) > 0)
                                    Case egRelation.DownDept
                                        Me._chkRelation_2.Checked = (InStr(1, .Relation, j, CompareMethod.Text) > 0)
                                    Case egRelation.SameProc
                                        Me._chkRelation_3.Checked = (InStr(1, .Relation, j, CompareMethod.Text) > 0)
                                End Select
                            Next

                        Case CESEnum_wfScopeType.AuthByFld '按字段（只有标准处理人在此设置）
                            Me._chkAuthType_2.Checked = True

                            ' A single field id is shown by selecting it in cboFlds, which InitFld
                            ' must already have filled. Several ids joined by "^." are shown
                            ' instead as read-only text: for example, "12^.15" splits into two ids
                            ' whose table.field names are joined with "、".
                            If (.RtfIds <> "") Then
                                If InStr(1, .RtfIds, "^.") = 0 Then
                                    Me.txtFlds.Visible = False
                                    Me.cboFlds.Visible = True
                                    Me.cboFlds.ItemData = .RtfIds
                                Else
                                    Me.cboFlds.Visible = False
                                    Me.txtFlds.Visible = True
                                    sIds = Split(.RtfIds, "^.")

                                    For j = 0 To UBound(sIds)
                                        ' Each id is looked up in m_oWfTask.Flds, so every stored
                                        ' id must exist in that collection.
                                        Call AppItemToList(m_oWfTask.Flds.ItemById(sIds(j)).DtName & "." & m_oWfTask.Flds.ItemById(sIds(j)).RtfName, sFldIds, "、", False)
                                    Next j

                                    Me.txtFlds.Text = sFldIds
                                End If
                            End If

                            Me.CboMean.ItemData = .RtfMeaning

                        Case CESEnum_wfScopeType.AuthByPerson
                            Me._chkAuthType_3.Checked = True

                            ' User ids are resolved to names through the user repository for
                            ' display. m_sUserIds keeps the raw id string so it can be saved back
                            ' unchanged.
                            If (Not String.IsNullOrEmpty(.UserIds)) Then
                                Dim oRepo As New ESUserRepo
                                oRepo.Connect(g_newConnState, "", "")
                                Dim oList As ESUsers = oRepo.GetList("", 0, -1, "", False, .UserIds, False, 0, False)
                                Dim sUserTxt As String = ""
                                For j = 0 To (oList.Count() - 1)
                                    Call AppItemToList(oList(j).Name, sUserTxt, "、", False)
                                Next

                                Me.m_sUserIds = .UserIds
                                Me.txtUserName.Text = sUserTxt
                            End If
                    End Select
                End With
            Next
        End If
        ' Calls the auth-type change handler directly so the controls that depend on the loaded
        ' auth type are refreshed.
        Call Me.cboAuthType_SelectedIndexChanged(Me.cboAuthType, New EventArgs)

        '供后续编辑工作流权限时参考
        rdo = Nothing

        ' Maps the co-signing manner to its option button, and any unrecognised value falls back
        ' to the all-agree option.
        Select Case (m_oWfTask.Flag)
            Case CESEnum_wftaskCoManner.AllAgree
                _optFlag_0.Checked = True
                rdo = Me._optFlag_0
            Case CESEnum_wftaskCoManner.MajAgree
                _optFlag_1.Checked = True
                rdo = Me._optFlag_1
            Case CESEnum_wftaskCoManner.AnyAgree
                _optFlag_2.Checked = True
                rdo = Me._optFlag_2
            Case Else
                _optFlag_0.Checked = True
                rdo = Me._optFlag_0
        End Select

        oAuth = Nothing
    End Sub

    ''' <summary>
    ''' 编辑期限设置和催告设置
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EditDeadLine()

        Dim oDLType As CESType_wftDeadLine = m_oWfTask.DLType

        With oDLType

            ' The first Select chooses the deadline-type radio. The second fills only the inputs
            ' belonging to that type, leaving the inputs of other types at their initialised
            ' values.
            Select Case (.IfDeadLine)
                Case CESEnum_wfdlType.TimeUnit '时限单位
                    Me._optDlType_1.Checked = True
                Case CESEnum_wfdlType.EndByXxDay '一天内办结
                    Me._optDlType_3.Checked = True
                Case CESEnum_wfdlType.NoneLimit '无时限
                    Me._optDlType_0.Checked = True
                Case CESEnum_wfdlType.EndByXxTime '何时办毕
                    Me._optDlType_2.Checked = True
                Case CESEnum_wfdlType.EndByFld '按字段设置
                    Me._optDlType_4.Checked = True
            End Select

            Select Case (.IfDeadLine)
                Case CESEnum_wfdlType.TimeUnit  '时限类型 '时限单位
                    Me._cboDlUnit_0.ItemData = .TdUnit
                    Me._txtDlNum_0.Text = .TdNum

                Case CESEnum_wfdlType.EndByXxTime '何时办毕
                    ' The same DlTime value is loaded into both the day picker and the time
                    ' picker.
                    Me.dtDlDay.Value = .DlTime
                    Me.dtDlTime.Value = .DlTime

                Case CESEnum_wfdlType.EndByXxDay '一天内办结
                    Me._cboDlUnit_1.ItemData = .TdUnit
                    Me._txtDlNum_1.Text = .TdNum
                    Me.dtDlTime1.Value = .DlTime

                    ' Only month and week units carry an extra day value: day of month for Month
                    ' and weekday for Week. Other units set neither combo.
                    Select Case (.TdUnit)
                        Case CESEnum_wftimeUnit.Month
                            Me.cboDlDay.ItemData = .DlDay
                        Case CESEnum_wftimeUnit.Week
                            Me.cboDlWk.ItemData = .DlWk
                    End Select

                Case CESEnum_wfdlType.EndByFld '按字段设置
                    Me.cboDlFld.ItemData = .DlRtfId
            End Select

            ' The reminder box is checked for any manner above NoRemind, but only the once and
            ' more-than-once manners select a radio button.
            Me.chkRemind.Checked = (.IfRemind > CESEnum_wfrmdManner.NoRemind)

            If ((.IfRemind) = CESEnum_wfrmdManner.IfRemindOnce) Then
                Me._optRemind_0.Checked = True
            ElseIf ((.IfRemind) = CESEnum_wfrmdManner.IfRemindMoreThanOnce) Then
                Me._optRemind_1.Checked = True
            End If

            ' Reminder and repeat units and counts are copied whether or not reminders are on, so
            ' they stay filled if the user turns reminders on later.
            Me._cboRemind_0.ItemData = .RmdUnit
            Me._txtRemind_0.Text = .RmdNum
            Me._cboRemind_1.ItemData = .ReUnit
            Me._txtRemind_1.Text = .ReNum
            Me.chkAutoSubmit.Checked = .AutoCommit
        End With

    End Sub


    Private Sub EditProc()
        Dim lProcId As Integer = m_oWfTask.PIdNew

        ' A PIdNew of 0 means no chained process is set, so the transfer controls stay blank.
        If (lProcId = 0) Then
            Exit Sub
        End If

        Dim oWorkflow As cWorkflow
        oWorkflow = m_oRepo.GetOne(lProcId, True)

        ' The process name is shown to the user, while Tag keeps its id for later use.
        Me.txtTransProc.Text = oWorkflow.PName

        Me.txtTransProc.Tag = lProcId
        ' InitTasks has to fill cboTransTask with the target process's tasks before TIdNew can be
        ' selected in it. The lProcId variable is reused here to hold the task id.
        Call InitTasks(lProcId)

        lProcId = m_oWfTask.TIdNew
        Me.cboTransTask.ItemData = lProcId

    End Sub

    ''' <summary>
    ''' 更新窗体
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cboTaskType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTaskType.SelectedIndexChanged
        ' The sub-process state comes from m_iTaskType, which the combo cannot change, while the
        ' send-task state comes from the selected combo value 1.
        Dim bSubProc As Boolean = (m_iTaskType = 2)
        Dim bSendTask As Boolean = (Me.cboTaskType.ItemData = 1)

        Me.frTrans.Visible = bSubProc

        Me.btnSelectProc.Enabled = bSubProc
        Me.cboTransTask.Enabled = bSubProc

        ' Tabs are rebuilt from scratch in a fixed order on every change. Type 0 gets P0, P1, P2,
        ' P3, P4, P7 and P6. Type 1 gets the same set without P1. Type 2 gets P0, P1 and P5.
        Me.SSTab1.TabPages.Clear()
        Me.SSTab1.TabPages.Add(Me.P0)

        If (Not bSendTask) Then
            Me.SSTab1.TabPages.Add(Me.P1)
        End If

        If (Not bSubProc) Then
            '主界面设置
            Me.SSTab1.TabPages.Add(Me.P2)

            '权限设置
            Me.SSTab1.TabPages.Add(Me.P3)

            '期限催办设置
            Me.SSTab1.TabPages.Add(Me.P4)

            '提交提示
            Me.SSTab1.TabPages.Add(Me.P7)
        End If

        If (bSubProc) Then
            '串联子流程设置
            Me.SSTab1.TabPages.Add(Me.P5)
        End If

        If (Not bSubProc) Then
            '自动转批设置
            Me.SSTab1.TabPages.Add(Me.P6)
        End If

        ' Sub-processes hide the majority-agree option, and InitAuth moves the selection off it
        ' when needed.
        Me._optFlag_1.Visible = Not (bSubProc)

        ' Read-only, and with it back-data, can be enabled only for a type 0 task that is neither
        ' a send task nor a sub-process.
        Me.chkReadOnly.Enabled = Not bSubProc And Not bSendTask
        Me.chkSendBack.Enabled = Not (bSubProc)
        Me.chkBackData.Enabled = Me.chkReadOnly.Enabled
        Me.chkCommitByData.Enabled = Not (bSubProc)
        Me.chkNoTempSave.Enabled = Not (bSubProc)
        Me.chkPrint.Enabled = Not (bSubProc)
        Me.chkPrintRead.Enabled = Not (bSubProc)
        Me.chkBatchDealWi.Enabled = Not (bSubProc)

        ' Every disabled option is also unchecked, so a value the current type cannot use is never
        ' left checked.
        If (Not Me.chkReadOnly.Enabled) Then
            Me.chkReadOnly.Checked = False
        End If

        If (Not Me.chkBackData.Enabled) Then
            Me.chkBackData.Checked = False
        End If

        If (Not Me.chkSendBack.Enabled) Then
            Me.chkSendBack.Checked = False
        End If

        ' A send task clears save-return-data without disabling it.
        If (bSendTask) Then
            Me.chkSaveRetData.Checked = False
        End If

        If (Not Me.chkCommitByData.Enabled) Then
            Me.chkCommitByData.Checked = False
        End If

        If (Not Me.chkNoTempSave.Enabled) Then
            Me.chkNoTempSave.Checked = False
        End If

        If (Not Me.chkPrint.Enabled) Then
            Me.chkPrint.Checked = False
        End If

        If (Not Me.chkPrintRead.Enabled) Then
            Me.chkPrintRead.Checked = False
        End If

        If (Not Me.chkBatchDealWi.Enabled) Then
            Me.chkBatchDealWi.Checked = False
        End If

        ' Re-runs the read-only handler because the unchecking above may have changed chkReadOnly.
        Call Me.chkReadOnly_CheckedChanged(Me.chkReadOnly, New EventArgs)

        ' Only for ordinary tasks. This resets the permission combos to their defaults, so
        ' permission selections made before a type change are lost.
        If (Not bSendTask And Not bSubProc) Then Call InitAuth()

    End Sub

    ''' <summary>
    ''' 初始化权限设置
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitAuth()
        Dim i As Integer
        ' Fills three auth types from consecutive resource ids and selects type 1 by default.
        Me.cboAuthType.Clear()

        For i = 0 To 2
            Me.cboAuthType.AddItem(i, ResourceControl.LoadResString("" & (35046 + i)), True)
        Next

        Me.cboAuthType.ItemData = 1

        ' Three actor types, with type 0 selected by default.
        Me.cboActorType.Clear()

        For i = 0 To 2
            Me.cboActorType.AddItem(i, ResourceControl.LoadResString("" & (34997 + i)), True)
        Next

        Me.cboActorType.ItemData = 0

        Me.CboMean.Clear()

        For i = 0 To 4
            Me.CboMean.AddItem(i, ResourceControl.LoadResString("" & (35056 + i)), True)
        Next

        ' No field meaning is preselected, so it stays empty until EditAuth or the user sets one.
        Me.CboMean.SelectedIndex = -1

        Me.cmdFlds.Enabled = False

        ' A sub-process allows only all-agree or any-agree, so any other selection is forced to
        ' all-agree. Other types keep any of the three options and fall back to all-agree when
        ' none is checked.
        If (m_iTaskType = 2) Then
            '子流程只能是所有人同意
            If (Not (_optFlag_0.Checked Or Me._optFlag_2.Checked)) Then
                _optFlag_0.Checked = True
            End If
        Else
            If (Not (_optFlag_0.Checked Or Me._optFlag_1.Checked Or Me._optFlag_2.Checked)) Then
                _optFlag_0.Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' 初始化字段设置
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitFld()
        Dim i As Integer
        Dim lCount As Integer
        Dim oItem As CESType_wftFld
        Dim sDemoTable As String = ""

        '加载时先初始化字段列表
        If (m_bNew) Then
            Call m_oRepo.InitWftFlds(m_oWfTask)
            Me.m_oWftFlds = m_oWfTask.Flds
        Else
            Me.m_oWftFlds = m_oWfTask.Flds
        End If

        Me.cboTab.Clear()
        Me.cboCol.Clear()

        '加载字段列：组号、表名、别名
        For i = 0 To 1
            Me.cboCol.AddItem(i, ResourceControl.LoadResString("39324" & (39077 + i)), True)
        Next

        Me.cboCol.AddItem(2, ResourceControl.LoadResString("39330"), True)

        ' The return-receipt column entry is added only when save-return-data is both enabled and
        ' checked, which matches the visible width of the grid column below.
        If (Me.chkSaveRetData.Enabled) Then
            If (Me.chkSaveRetData.Checked) Then
                Me.cboCol.AddItem(3, ResourceControl.LoadResString("39346"), True) '退件记收
            End If
        End If

        Me.cboCol.SelectedIndex = 0

        'ESP-3431:条件设置dropdown是包括字段的（中文名在前）
        With Me.grdFlds
            .ClearCols()
            .AddCol(ResourceControl.LoadResString("39342"), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.Manual, MyGrid.CESEnum_GridColDataType.eColIsString, , , , , True)
            .AddCol(ResourceControl.LoadResString("39358"), 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.Manual, MyGrid.CESEnum_GridColDataType.eColIsString, , , , , True)
            .AddCol(ResourceControl.LoadResString("39378"), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.Manual, MyGrid.CESEnum_GridColDataType.eColIsString, , , , , True)
            .AddCol(ResourceControl.LoadResString("39394"), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.Combo, MyGrid.CESEnum_GridColDataType.eColIsString, , , , , True)
            .AddCol(ResourceControl.LoadResString("39410"), 60, Ocx11.MyGrid.CESEnum_GridColEditStyle.Combo, MyGrid.CESEnum_GridColDataType.eColIsString, , , , , True)
            .AddCol(ResourceControl.LoadResString("39426"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.Combo, MyGrid.CESEnum_GridColDataType.eColIsString, , , , , True)
            ' A width of 0 hides the column, so it becomes visible only under the same
            ' save-return-data condition.
            .AddCol(ResourceControl.LoadResString("39442", "39476"), _
                        IIf((Me.chkSaveRetData.Enabled And Me.chkSaveRetData.Checked), 100, 0), Ocx11.MyGrid.CESEnum_GridColEditStyle.Combo, MyGrid.CESEnum_GridColDataType.eColIsString, , , , , True)

            .AddCol(ResourceControl.LoadResString("39472"), 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.Lock, MyGrid.CESEnum_GridColDataType.eColIsString, , , , , True)
            '20141212-YD35791-审批流程--字段配置中，表单字段太多下拉列表太小，不方便查看
            .AddCol(ResourceControl.LoadResString("39488"), 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.Manual, MyGrid.CESEnum_GridColDataType.eColIsString, , , , , True)

            lCount = m_oWftFlds.Count()

            If (lCount > 0) Then
                .RowCount = lCount

                For i = 0 To (lCount - 1)
                    oItem = m_oWftFlds.Item(i)
                    ' Each "Not (x = False)" turns the field flag into a Boolean for the grid
                    ' cell.
                    .SetRow(i, oItem.DtName, oItem.RtfId, oItem.RtfName, _
                                                                      Not (oItem.Editable = False), Not (oItem.Hidden = False), _
                                                                      Not (oItem.DelData = False), Not (oItem.ClearAtBack = False), oItem.AutoCommitData, _
                                                                     oItem.BaseType)

                    ' A table name is added whenever it differs from the previous row's table, so
                    ' each name appears once only if a table's fields are contiguous in the list.
                    If (oItem.DtName <> sDemoTable) Then
                        cboTab.AddItem(oItem.DtName, , True)
                        sDemoTable = oItem.DtName
                    End If

                    ' Virtual fields get read-only cells in columns 6 and 7 and are not offered in
                    ' cboFlds or cboDlFld.
                    If (oItem.IsVirtual = True) Then
                        .CellReadonly(i, 6) = True
                        .CellReadonly(i, 7) = True
                    Else
                        Me.cboFlds.AddItem(oItem.RtfId, oItem.DtName & "." & oItem.RtfName, True)

                        '日期字段
                        If ((oItem.Style = CESEnum_TabStyle.NumStyle) And (oItem.BaseType = CESEnum_BaseType.DateType)) Then
                            Me.cboDlFld.AddItem(oItem.RtfId, oItem.RtfName, True)
                        End If
                    End If
                Next
            End If

            .AutoResizeColumns()
        End With


        ' With no date field, the by-field deadline option and its combo are disabled. Otherwise
        ' the first field is preselected.
        If (Me.cboDlFld.Items.Count() = 0) Then
            Me._optDlType_4.Enabled = False
            Me.cboDlFld.Enabled = False
        Else
            Me.cboDlFld.SelectedIndex = 0
        End If

        ' No table means the task has no fields, so the dialog shows a message and closes.
        If (Me.cboTab.Items.Count > 0) Then
            Me.cboTab.SelectedIndex = 0
        Else
            Call ErrorControl.EchoMsg(ResourceControl.LoadResString("39504"), True, ResourceControl.LoadResString("39518"))
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' 初始化数据传递、方向、字段设置
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitDataTran()
        ' Row 0 holds field ids and row 1 holds their table.field display names for
        ' cboFlds.AddRange. When there are no fields, the initial 2×2 array is passed unfilled.
        Dim sIds(1, 1) As String
        Dim oCbos As ArrayList
        Dim lCount As Integer
        Dim i As Integer
        Dim oItem As CESType_wftFld
        Dim oWftFlds As cWftFlds

        With Me.grdTrans
            .RowCount = 0
            .ClearCols()
            .AddCol(ResourceControl.LoadResString("39538"), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.Lock, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("", 60, Ocx11.MyGrid.CESEnum_GridColEditStyle.Manual, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString("39554"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.Manual, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString("39570"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.Manual, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("39586", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.Manual, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString("39594"), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.Combo, MyGrid.CESEnum_GridColDataType.eColIsString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .RowCount = 0
        End With

        oWftFlds = New cWftFlds

        ' Fields are loaded fresh from the task's template into a new collection, and that
        ' collection replaces m_oWftFlds.
        Call m_oRepo.InitWftFlds(m_oWfTask.RtId, 0, oWftFlds)

        Me.m_oWftFlds = oWftFlds
        oCbos = New ArrayList
        lCount = oWftFlds.Count

        If (lCount > 0) Then
            '界面更友好
            ReDim sIds(1, (lCount - 1))

            For i = 0 To (lCount - 1)
                oItem = oWftFlds.Item(i)
                sIds(0, i) = oItem.RtfId
                sIds(1, i) = oItem.DtName & "." & oItem.RtfName

                ' The dropdown starts with a blank entry with value 0, so a transfer row can be
                ' left without a source field.
                If (i = 0) Then
                    oCbos.Add(New Ocx11.CboItem("", 0))
                End If

                oCbos.Add(New Ocx11.CboItem(oItem.DtName & "." & oItem.RtfName, oItem.RtfId))
            Next
        End If

        ' Only grid column 1 gets the field dropdown.
        Me.grdTrans.SetDropDown(1, oCbos)
        Me.cboFlds.AddRange(sIds)

        oWftFlds = Nothing
    End Sub
End Class
