' Edits one rule that controls cases: either a rule that creates cases or one that deletes them,
' as chosen by the rule type given to ShowAndReturn. ShowAndReturn stores the caller's arguments,
' and Load uses them to build or fetch the typed rule object, which it shares with m_oRule. The
' sub-dialogs for target table, condition, fill manner and advanced options edit that object in
' place, and ShowDesc rebuilds its description after each change. OK validates the form, copies it
' into the rule, checks that the rule is unique, and adds or updates it; Save As stores a copy
' under a new name. Option Compare Text makes every = and <> on strings here ignore case.
Option Compare Text
Friend Class frmDgn_RuleCase
    Inherits BaseDialogForm
    ''
    ''控制案件的规则
    ''
    Private m_sRuleId As String
    ''' <summary>
    ''' Source table id from the caller; a new rule gets it as RtId, and it is passed to the
    ''' target-table and expression dialogs.
    ''' </summary>
    Private m_sRtId As String
    '
    '是否有关联的工作流
    Private m_bHasWF As Boolean
    '
    '设置有关联的工作流后，需要保存的工作流信息
    Private m_oWfTasks As cWfTasks
    
    '是否另存
    Private m_bIsSaveAs As Boolean
    '
    '是否新增的
    Private m_bIsNew As Boolean
    '
    '目的表的物理表列表
    Private m_sDTs As String
    
    '规则类型
    Private m_iRuleType As Enum_RuleType
    '
    Private m_oRule As New cRuleBase
    ''' <summary>
    ''' Both repositories are created and connected whatever the rule type, though only the one
    ''' matching m_iRuleType is used for a given rule.
    ''' </summary>
    Private m_oRepoDelCase As New cRuleDelCaseRepo
    Private m_oRepoNewCase As New cRuleNewCaseRepo
    ''' <summary>
    ''' Only the typed rule matching m_iRuleType is ever set, and m_oRule points to that same
    ''' object, so base properties written through m_oRule are saved when the typed object goes to
    ''' its repository.
    ''' </summary>
    Private m_oRuleDelCase As cRuleDelCase
    Private m_oRuleNewCase As cRuleNewCase
    
    '窗体是否正在加载
    Private m_bFormLoading As Boolean
    
    ''' <summary>
    ''' The fields are set before ShowDialog because Load runs inside it and reads them. isSaveAs
    ''' and rule are written back only on OK, so after Cancel the caller's variables keep their
    ''' values.
    ''' </summary>
    Public Function ShowAndReturn(Optional ByVal ruleId As String = "", Optional ByVal rtId As String = "", Optional ByVal rtName As String = "", Optional ByVal hasWF As Boolean = False, Optional ByVal ruleType As Enum_RuleType = 0, Optional ByRef wfTasks As cWfTasks = Nothing, Optional ByRef isSaveAs As Boolean = False, Optional ByRef rule As cRuleBase = Nothing) As System.Windows.Forms.DialogResult
        '
        Me.m_bHasWF = hasWF
        Me.m_sRtId = rtId
        Me.m_sRuleId = ruleId
        Me.m_iRuleType = ruleType
        Me.m_oWfTasks = wfTasks
        '
        ShowAndReturn = Me.ShowDialog()
        ' On OK, m_oRule is the object that was added, updated or saved as a copy, and isSaveAs
        ' tells which.
        If ShowAndReturn = Windows.Forms.DialogResult.OK Then
            isSaveAs = Me.m_bIsSaveAs
            rule = Me.m_oRule
        End If
    End Function
    
    ''' <summary>
    ''' Reachable only for new-case rules, because Load hides the button otherwise and
    ''' m_oRuleNewCase is then unset.
    ''' </summary>
    Private Sub cmdAdv_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdv.Click
        '
        '设置高级选项
        Dim frm As New frmDgn_RuleCase_Adv
        ' After an OK, a filler type of 0 has its filler id reset to 0, so no id is left with that
        ' type.
        If frm.ShowAndReturn(Me.m_oRuleNewCase.FillerType, Me.m_oRuleNewCase.FillerRtfId, Me.m_sRtId) = Windows.Forms.DialogResult.OK AndAlso Me.m_oRuleNewCase.FillerType = 0 Then
            Me.m_oRuleNewCase.FillerRtfId = 0
        End If
    End Sub
    
    Private Sub CmdCancle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancle.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    
    ''' <summary>
    ''' Rebuilds Op from scratch as a list of codes for the checked options, in the order 0, 1, 3,
    ''' 2. If no option is checked, Op becomes "", which cmdOk rejects.
    ''' </summary>
    Private Sub SetRuleOp()
        '设置规则的操作
        Dim sAdd As String
        sAdd = ""
        If Me._optOp_0.Checked Then
            Call AppItemToList(Enum_V6_Op.V4Op_ESREG_PROC_NOCHEN, sAdd)
        End If
        If Me._optOp_1.Checked Then
            Call AppItemToList(Enum_V6_Op.V4Op_ESREG_PROC_NOREDIR, sAdd)
        End If
        If Me._optOp_3.Checked Then
            Call AppItemToList(Enum_V6_Op.V4Op_ESREG_PROC_CHEN, sAdd)
        End If
        If Me._optOp_2.Checked Then
            Call AppItemToList(Enum_V6_Op.V4Op_ESREG_PROC_ONLYPRIV, sAdd)
        End If
        Me.m_oRule.Op = sAdd
    End Sub
    
    ''' <summary>
    ''' Checks run in a fixed order (name, target table, type-specific fields, Op, workflow tasks,
    ''' uniqueness), and each one returns early so the dialog stays open. Save errors jump to errH.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        '
        '创建规则
        On Error GoTo errH
        Dim sMsg As String
        '
        If Trim(Me.txtRuleName.Text) = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ConstAskCompleteThing, ConstSoftwareName))
            Me.txtRuleName.Focus()
            Exit Sub
        End If
        '
        If ValidRtName() = False Then Exit Sub
        '
        If Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            ' A new-case rule needs at least one fill manner, which is set through cmdSetManner.
            If Me.m_oRuleNewCase.FillManner.Count = 0 Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(ConstAskCompleteThing, ConstSoftwareName))
                Me.cmdSetManner.Focus()
                Exit Sub
            End If
            If Me.optAutoCommit.Checked Then
                ' Auto-commit can be left checked but disabled when InitAutoCommit finds a
                ' workflow sender on the target table; the user must switch to the temporary
                ' option on that tab.
                If Not Me.optAutoCommit.Enabled Then
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(ConstAskCompleteThing, ConstSoftwareName))
                    Call Me.tabs.SelectTab(Me.TabPage3)
                    Exit Sub
                End If
            End If
            '
            Me.m_oRuleNewCase.IfQuickOpen = Me.chkQuickOpen.Checked
            Me.m_oRuleNewCase.AutoCommit = Me.optAutoCommit.Checked
            '
            Me.m_oRuleNewCase.DistinctFromSelf = Me.chkDistinctFromSelf.Checked
            '
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            '
            If Me.m_oRule.FilterCond = "" Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(ConstAskCompleteThing, ConstSoftwareName))
                Exit Sub
            End If
        End If
        '
        '再设置 Op
        Call SetRuleOp()
        If m_oRule.Op Is Nothing Or m_oRule.Op = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ConstAskCompleteThing, ConstSoftwareName))
            Me.tabs.SelectTab(0)
            Exit Sub
        End If
        '
        Dim sTitle As String
        Dim sTIds As String
        Dim sNames As String
        sNames = ""
        sTIds = ""
        sTitle = ""
        
        ' GetRuleProp_Tids returns the task ids and fills sNames and sTitle through ByRef. A
        ' non-empty sTitle is a question with No as the default; answering No returns to tab index
        ' 1, which exists only when there is a workflow.
        If Me.m_bHasWF Then
            '
            '工作流任务处理
            sTIds = ModUiExpFunc.GetRuleProp_Tids(Me.grd, sNames, sTitle)
            '
            If Len(sTitle) > 0 Then
                If MsgBox(sTitle, MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, ResourceControl.LoadResString(ConstAskSure)) = MsgBoxResult.No Then
                    '
                    Me.tabs.SelectedIndex = 1
                    '
                    Exit Sub
                End If
            End If
        Else
            '
            sTIds = ""
            sNames = ""
            '
        End If
        '
        '设置规则
        With Me.m_oRule
            .RuleId = Me.m_sRuleId
            ' The remaining properties are copied from the form only now, so every earlier exit
            ' leaves m_oRule's name and flags unchanged.
            .RuleName = PubFunc.ClearSpecChar(Me.txtRuleName.Text) '注，如果包含非法字符，则在真正保存规则时会报错
            .WftIds = sTIds
            .WftNames = sNames
            .UseIsNull = Me.chkUseIsNull.Checked
            .AppHide = Me.chkAppHide.Checked
            .AppMenu = Me.chkAppMenu.Checked
        End With
        '
        Call Me.ShowDesc()
        '
        '检查一下规则是否唯一
        sMsg = ""
        ' Uniqueness is checked after the name and the other properties are set, so the repository
        ' sees the values about to be saved.
        If Not _CheckUnique(m_oRule, sMsg) Then
            ErrorControl.EchoMsg(sMsg)
            txtRuleName.Focus()
            Exit Sub
        End If
        '
        If Me.m_bIsNew Then
            ' _Add and _Update raise the repository's error on failure, which lands in errH and
            ' keeps the dialog open.
            Call _Add()
        Else
            Call _Update()
        End If
        '
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
' Shows the error from a failed save or check; DialogResult is not set to OK, so the dialog stays
' open.
errH:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Exit Sub
    End Sub
    
    ''' <summary>
    ''' Chooses the repository by the rule's own RuleType property rather than by m_iRuleType.
    ''' </summary>
    Private Function _CheckUnique(ByVal r As cRuleBase, ByRef msg As String) As Boolean
        '
        If r.RuleType = Enum_RuleType.esRuleType_NewCase Then
            _CheckUnique = m_oRepoNewCase.CheckUnique(r, msg)
            '
        ElseIf r.RuleType = Enum_RuleType.esRuleType_DeleteCase Then
            _CheckUnique = m_oRepoDelCase.CheckUnique(r, msg)
        End If
        '
    End Function
    
    ''' <summary>
    ''' m_oRule is reassigned before the Nothing check, so it always refers to what the repository
    ''' returned. A Nothing result raises the repository's error, which Load's handler reports.
    ''' </summary>
    Private Sub _GetOne(ByVal ruleId As String)
        '得到一个规则
        '选择的是创建案件
        If Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            m_oRuleNewCase = m_oRepoNewCase.GetOne(ruleId, False)
            Me.m_oRule = m_oRuleNewCase
            If m_oRuleNewCase Is Nothing Then
                Err.Raise(m_oRepoNewCase.ErrNumber, , m_oRepoNewCase.ErrDescription)
            End If
            '
            '选择的是删除案件
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            m_oRuleDelCase = m_oRepoDelCase.GetOne(ruleId)
            Me.m_oRule = m_oRuleDelCase
            If m_oRuleDelCase Is Nothing Then
                Err.Raise(m_oRepoDelCase.ErrNumber, , m_oRepoDelCase.ErrDescription)
            End If
            '
        End If
    End Sub
    
    ''' <summary>
    ''' The error number and text are read right after Add, before any other call on the repository.
    ''' On success, m_sRuleId takes whatever RuleId the shared rule object holds after Add.
    ''' </summary>
    Private Sub _Add()
        '
        '增加及保存一个规则
        '
        Dim bSuccess As Boolean
        Dim lErrNumber As Integer
        Dim sErrDesc As String
        '
        bSuccess = False
        lErrNumber = 0
        sErrDesc = ""
        If Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            bSuccess = Me.m_oRepoNewCase.Add(Me.m_oRuleNewCase, Nothing)
            lErrNumber = m_oRepoNewCase.ErrNumber
            sErrDesc = m_oRepoNewCase.ErrDescription
            '
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            bSuccess = Me.m_oRepoDelCase.Add(Me.m_oRuleDelCase, Nothing)
            lErrNumber = m_oRepoDelCase.ErrNumber
            sErrDesc = m_oRepoDelCase.ErrDescription
            '
        End If
        If bSuccess Then
            Me.m_sRuleId = m_oRule.RuleId
        Else
            Err.Raise(lErrNumber, , sErrDesc)
        End If
    End Sub
    
    ''' <summary>
    ''' Same pattern as _Add, but the dialog keeps the rule id it was opened with; on failure the
    ''' error is raised for cmdOk's handler.
    ''' </summary>
    Private Sub _Update()
        '
        '修改并保存一个规则
        '
        Dim bSuccess As Boolean
        Dim lErrNumber As Integer
        Dim sErrDesc As String
        '
        bSuccess = False
        lErrNumber = 0
        sErrDesc = ""
        If Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            bSuccess = Me.m_oRepoNewCase.Update(Me.m_oRuleNewCase, Nothing, "", "")
            lErrNumber = Me.m_oRepoNewCase.ErrNumber
            sErrDesc = Me.m_oRepoNewCase.ErrDescription
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            bSuccess = Me.m_oRepoDelCase.Update(Me.m_oRuleDelCase, Nothing, "", "")
            lErrNumber = Me.m_oRepoDelCase.ErrNumber
            sErrDesc = Me.m_oRepoDelCase.ErrDescription
        End If
        If Not bSuccess Then
            Err.Raise(lErrNumber, , sErrDesc)
        End If
    End Sub
    
    ''' <summary>
    ''' Saves the rule as it is held in m_oRule. Unlike cmdOk, this does not copy the name box or
    ''' check boxes in first. The default name is the current name plus a suffix.
    ''' </summary>
    Private Sub _SaveAs()
        '
        '另存一个规则
        Dim sMsg As String
        Dim sTitle As String
        Dim sDef As String
        Dim sName As String
        '
        sMsg = ResourceControl.LoadResString(ConstAskCompleteThing, ConstSoftwareName)
        sTitle = ResourceControl.LoadResString(ConstMltem_SaveAs)
        '
        sDef = m_oRule.RuleName & " 副本"
        sName = PubSelectFunc.InputText(sMsg, sTitle, sDef, "", False, False)
        ' An empty answer, or one equal to the current name (ignoring case), cancels the copy
        ' before anything in the rule changes.
        If Len(sName) = 0 Then Exit Sub
        '
        If sName = m_oRule.RuleName Then Exit Sub
        '
        m_oRule.RuleId = ""
        '
        '保留原有名称（以防另存不成的情况下，退回）。
        Dim sOldName As String
        ' The rule id is already cleared by this point, so the copy goes to Add as a new rule, the
        ' same way _Add saves one.
        sOldName = m_oRule.RuleName
        '
        m_oRule.RuleName = sName
        '
        Dim bSuccess As Boolean
        Dim lErrNumber As Integer
        Dim sErrDesc As String
        '
        bSuccess = False
        lErrNumber = 0
        sErrDesc = ""
        If Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            bSuccess = _SaveAs_NewCase(sName, sOldName, lErrNumber, sErrDesc)
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            bSuccess = _SaveAs_DelCase(sName, sOldName, lErrNumber, sErrDesc)
        End If
        ' On failure the error is shown and the dialog stays open. On success it closes with OK,
        ' and cmdSaveAs_Click reads that result to set m_bIsSaveAs.
        If Not bSuccess Then
            Call ErrorControl.EchoError(lErrNumber, sErrDesc, Me.Text, True, 0)
        Else
            '
            '成功
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
            '
        End If
    End Sub
    
    ''' <summary>
    ''' If the name is not unique, the old name is put back and the function returns False with
    ''' errNumber and errDesc untouched. Otherwise it passes on Add's result and the repository's
    ''' error details.
    ''' </summary>
    Private Function _SaveAs_NewCase(ByVal newName As String, ByVal oldName As String, ByRef errNumber As Integer, ByRef errDesc As String) As Boolean
        Dim sError As String
        sError = ""
        If Not m_oRepoNewCase.CheckUnique(m_oRule, sError) Then
            Call ErrorControl.EchoMsg(sError)
            m_oRule.RuleName = oldName
            Exit Function
        End If
        Dim bSuccess As Boolean
        bSuccess = False
        bSuccess = Me.m_oRepoNewCase.Add(Me.m_oRuleNewCase, Nothing)
        errNumber = m_oRepoNewCase.ErrNumber
        errDesc = m_oRepoNewCase.ErrDescription
        _SaveAs_NewCase = bSuccess
    End Function
    
    ''' <summary>
    ''' Same steps as _SaveAs_NewCase, using the delete-case repository and rule object.
    ''' </summary>
    Private Function _SaveAs_DelCase(ByVal newName As String, ByVal oldName As String, ByRef errNumber As Integer, ByRef errDesc As String) As Boolean
        Dim sError As String
        sError = ""
        If Not m_oRepoDelCase.CheckUnique(m_oRule, sError) Then
            Call ErrorControl.EchoMsg(sError)
            m_oRule.RuleName = oldName
            Exit Function
        End If
        Dim bSuccess As Boolean
        bSuccess = False
        bSuccess = Me.m_oRepoDelCase.Add(Me.m_oRuleDelCase, Nothing)
        errNumber = m_oRepoDelCase.ErrNumber
        errDesc = m_oRepoDelCase.ErrDescription
        _SaveAs_DelCase = bSuccess
    End Function
    
    ''' <summary>
    ''' m_bIsSaveAs becomes True only when the copy was saved and the dialog set OK; a cancelled or
    ''' failed save leaves it False.
    ''' </summary>
    Private Sub cmdSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveAs.Click
        Call Me._SaveAs()
        '
        m_bIsSaveAs = Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    
    ''' <summary>
    ''' A target table must be chosen first. The fill dialog edits m_oRuleNewCase directly, so only
    ''' the description needs refreshing afterwards.
    ''' </summary>
    Private Sub cmdSetManner_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetManner.Click
        
        '
        If ValidRtName() = False Then Exit Sub
        '
        Dim frm As New frmDgn_RuleCase_Fill
        If frm.ShowAndReturn(m_oRuleNewCase) = Windows.Forms.DialogResult.OK Then
            Call Me.ShowDesc()
        End If
        '
        frm = Nothing
    End Sub
    
    Private Sub frmDgn_RuleCase_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' m_bFormLoading is set first so that CheckedChanged events raised while controls are
        ' filled do not call ShowDesc on a half-set form. m_bIsNew depends only on whether a rule
        ' id was passed in.
        On Error GoTo ErrorHandler
        '
        m_bFormLoading = True
        '
        Me.m_bIsNew = (Len(Me.m_sRuleId) = 0)
        '
        '初始化窗体
        Call Me.InitForm()
        '
        '新建对象
        '
        If Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            ' A fresh delete-case object is created even when editing; _GetOne later replaces it
            ' with the stored rule.
            m_oRuleDelCase = New cRuleDelCase
            Me.m_oRule = Me.m_oRuleDelCase
            '
            Me.Text = ResourceControl.LoadResString(ConstMltem_RuleDelCase, ConstSoftwareName)
            '
            '删除的时候，该选项无效
            Me.chkDistinctFromSelf.Visible = False
            '
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            ' Distinct-from-self starts checked for a new rule; SetForm overwrites it with the
            ' saved value when editing.
            m_oRuleNewCase = New cRuleNewCase
            Me.m_oRule = Me.m_oRuleNewCase
            '
            Me.Text = ResourceControl.LoadResString(ConstMltem_RuleNewCase, ConstSoftwareName)
            Me.chkDistinctFromSelf.Visible = True
            '
            Me.chkDistinctFromSelf.Checked = True
        End If
        '
        Me._optOp_2.Visible = (Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase)
        ' These visibility rules keep the new-case-only buttons (fill manner, advanced) away from
        ' delete rules, since their handlers use m_oRuleNewCase without checking it.
        Me.chkQuickOpen.Visible = (Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase)
        '
        Me.cmdSetManner.Visible = (Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase)
        Me.cmdAdv.Visible = (Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase)
        '
        '连接数据库
        Me.m_oRepoNewCase.Connect(g_newConnState, "", "")
        ' Both connections must be open before _GetOne, InitAutoCommit or the sub-dialogs use the
        ' repositories.
        Me.m_oRepoDelCase.Connect(g_newConnState, "", "")
        '
        If Me.m_bIsNew Then
            '
            Me.m_oRule.RtId = Me.m_sRtId
            '
            Me.frmAfterNewCase.Visible = False
            '
        Else
            '
            Call Me._GetOne(Me.m_sRuleId)
        End If
        '
        If Not Me.m_bIsNew Then
            ' Runs only after _GetOne has loaded a stored rule, since SetForm raises an error when
            ' RuleId is empty.
            Call Me.SetForm()
        End If
        '
        If (Me.m_bHasWF) Then
            ' The task grid is filled from the rule's saved task names. Option 0 is then hidden
            ' and options 1 and 2 get workflow-specific captions.
            Call ModUiExpFunc.SetForm_RuleTasks(Me.m_oRule.WftNames, Me.m_oWfTasks, Me.grd)
            '
            Me._optOp_0.Visible = False
            '
            Me._optOp_1.Text = ResourceControl.LoadResString(ConstMltem_MustReselTbByWF, ConstSoftwareName) '"必须重定目标表"
            Me._optOp_2.Text = ResourceControl.LoadResString(ConstMltem_CannotReselTbByWF, ConstSoftwareName) '"不可以重定目标表"
            '
            If Me._optOp_0.Checked Then
                ' A saved option 0 that is now hidden moves to option 1, so Op keeps a visible
                ' choice.
                Me._optOp_1.Checked = True
            End If
            '
        End If
        '
        Me.cmdSaveAs.Enabled = Not Me.m_bIsNew
        '
        m_bFormLoading = False
        
        Exit Sub
' Load errors, such as a rule that cannot be fetched, are reported here, but the dialog still
' opens.
ErrorHandler: 
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Exit Sub
    End Sub
    
    ''' <summary>
    ''' Copies a stored rule into the controls; m_bFormLoading keeps the CheckedChanged handlers
    ''' from rebuilding Op meanwhile.
    ''' </summary>
    Private Sub SetForm()
        '
        '填充窗体数据
        '
        If Me.m_oRule.RuleId = "" Then
            Err.Raise(-1, , ResourceControl.LoadResString(ConstAskCompleteThing))
        End If
        '
        With Me.m_oRule
            Me.txtRuleName.Text = .RuleName
            Call ModUiExpFunc.ShowRuleDescription(Me.rtxRule, Me.m_oRule.RuleDesc)
            Me.chkUseIsNull.Checked = .UseIsNull
        End With
        '
        If Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            ' Only new-case rules have this flag; for delete rules the box is hidden.
            Me.chkDistinctFromSelf.Checked = Me.m_oRuleNewCase.DistinctFromSelf
        End If
        '
        Call SetFormOp()
    End Sub
    
    ''' <summary>
    ''' Each option is checked when its code is in the Op list. The hide and menu flags are restored
    ''' only together with option 3, matching the handler that enables them only for that option.
    ''' </summary>
    Private Sub SetFormOp()
        If PubFunc.ItemExists(Enum_V6_Op.V4Op_ESREG_PROC_NOCHEN, Me.m_oRule.Op) Then
            Me._optOp_0.Checked = True
        End If
        If PubFunc.ItemExists(Enum_V6_Op.V4Op_ESREG_PROC_NOREDIR, Me.m_oRule.Op) Then
            Me._optOp_1.Checked = True
        End If
        If PubFunc.ItemExists(Enum_V6_Op.V4Op_ESREG_PROC_ONLYPRIV, Me.m_oRule.Op) Then
            Me._optOp_2.Checked = True
        End If
        If PubFunc.ItemExists(Enum_V6_Op.V4Op_ESREG_PROC_CHEN, Me.m_oRule.Op) Then
            Me._optOp_3.Checked = True
            '
            Me.chkAppHide.Checked = Me.m_oRule.AppHide
            Me.chkAppMenu.Checked = Me.m_oRule.AppMenu
        End If
        '
        If Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            Me.chkQuickOpen.Checked = Me.m_oRuleNewCase.IfQuickOpen
            ' formLoad True makes InitAutoCommit restore the saved auto-commit choice instead of
            ' defaulting to temporary save.
            Call InitAutoCommit(True)
        Else
            ' The post-creation frame applies only to new-case rules.
            Me.frmAfterNewCase.Visible = False
        End If
    End Sub
    
    ''' <summary>
    ''' Without a workflow, the tab at index 1 is removed; cmdOk selects index 1 only when there is
    ''' a workflow, so that index then means the task tab.
    ''' </summary>
    Private Sub InitForm()
        '
        Call Me.InitForm_Tabs()
        If Not Me.m_bHasWF Then
            Me.tabs.TabPages.RemoveAt(1)
        End If
    End Sub
    
    Private Sub InitForm_Tabs()
        '
        Me.TabPage1.Select()
    End Sub
    
    ''' <summary>
    ''' Acts only for the option being checked, so one change of choice refreshes once rather than
    ''' also for the option being unchecked. eventSender is an Object, so .Checked is resolved at
    ''' run time.
    ''' </summary>
    Private Sub optOp_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optOp.CheckedChanged
        If eventSender.Checked Then
            On Error GoTo ErrorHandler
            '
            Call Me.ShowDesc()
            '
            Exit Sub
ErrorHandler: 
            ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
            Exit Sub
        End If
    End Sub
    
    ''' <summary>
    ''' Shared by options 2 and 3: the hide and menu boxes work only with option 3, and leaving it
    ''' clears them so cmdOk does not save stale flags.
    ''' </summary>
    Private Sub _optOp_3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_3.CheckedChanged, _optOp_2.CheckedChanged
        '
        Me.chkAppHide.Enabled = Me._optOp_3.Checked
        Me.chkAppMenu.Enabled = Me._optOp_3.Checked
        '
        If Not Me._optOp_3.Checked Then
            Me.chkAppMenu.Checked = False
            Me.chkAppHide.Checked = False
        End If
        '
        Me.ShowDesc()
    End Sub
    
    ''' <summary>
    ''' Clearing option 1 here, and option 0 in the next handler, keeps at most one of the two
    ''' checked, so Op never holds both codes.
    ''' </summary>
    Private Sub _optOp_0_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_0.CheckedChanged
        If Me._optOp_0.Checked Then
            Me._optOp_1.Checked = False
        End If
        Me.ShowDesc()
    End Sub
    
    Private Sub _optOp_1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_1.CheckedChanged
        If Me._optOp_1.Checked Then
            Me._optOp_0.Checked = False
        End If
        '
        Me.ShowDesc()
    End Sub
    
    ''' <summary>
    ''' Passes the current target to the selection dialog and, after an OK, writes the chosen id and
    ''' name back to the typed rule. For new-case rules, InitAutoCommit(False) re-evaluates the
    ''' workflow options for the new target.
    ''' </summary>
    Private Sub cmdSelTmp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelTmp.Click
        '
        '指定目的表
        Dim frm As New frmDgn_Rule_SelTmp
        Dim sTaId As String
        Dim sTaIdDest As String
        Dim sTaNameDest As String
        Dim sTaIdDestOld As String
        '
        sTaId = Me.m_sRtId
        sTaIdDest = ""
        sTaNameDest = ""
        If Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            sTaIdDest = Me.m_oRuleDelCase.RtIdDest
            sTaNameDest = Me.m_oRuleDelCase.RtNameDest
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            sTaIdDest = Me.m_oRuleNewCase.RtIdDest
            sTaNameDest = Me.m_oRuleNewCase.RtNameDest
        End If
        '
        sTaIdDestOld = sTaIdDest
        If frm.ShowAndReturn(sTaId, sTaIdDest, sTaNameDest, Me.m_iRuleType) = Windows.Forms.DialogResult.OK Then
            If Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
                Me.m_oRuleDelCase.RtIdDest = sTaIdDest
                Me.m_oRuleDelCase.RtNameDest = sTaNameDest
                '
            ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
                Me.m_oRuleNewCase.RtIdDest = sTaIdDest
                Me.m_oRuleNewCase.RtNameDest = sTaNameDest
                '
                '
                InitAutoCommit(False)
                '
            End If
            '
            '如果目的表发生了变化，则“条件”需要清除掉
            If sTaIdDestOld <> "" And sTaIdDestOld <> sTaIdDest Then
                ' The condition, and for new-case rules the fill manner, are cleared only when a
                ' target already existed and changed: "" to T1 keeps them, T1 to T2 clears them,
                ' and ids that differ only in case count as unchanged.
                If Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
                    Me.m_oRuleDelCase.FilterCond = ""
                ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
                    Me.m_oRuleNewCase.FilterCond = ""
                    '
                    '如果新建的，目的表变化后，清除掉原先的填充内容
                    If Me.m_oRuleNewCase.FillManner.Count > 0 Then
                        Me.m_oRuleNewCase.FillManner.Clear()
                        ' MakeDesc runs after Clear so the fill manner's description matches its
                        ' now-empty list.
                        Me.m_oRuleNewCase.FillManner.MakeDesc()
                    End If
                End If
            End If
            '
            Call Me.ShowDesc()
        End If
        '
CleanUp:
        frm = Nothing
        '
        Exit Sub
ErrorHandler: 
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume CleanUp
    End Sub
    
    ''' <summary>
    ''' The expression dialog needs the physical tables of the target, which GetDTsInfo builds just
    ''' before it opens; OK refreshes the description from the rule's FilterCond.
    ''' </summary>
    Private Sub cmdWhere_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdWhere.Click
        '
        If ValidRtName() = False Then Exit Sub
        '
        Dim frm As New frmDgn_Exp
        On Error GoTo ErrorHandler
        Call Me.GetDTsInfo()
        If frm.ShowAndReturn(Me.m_oRule.FilterCond, False, Enum_ExpDataType.esDT_STRING, Enum_esExpUseFor.EXP_DT, Enum_ExpDataType.esDT_STRING, Me.m_sDTs, Me.m_sRtId, ResourceControl.LoadResString(ConstMltem_EpxCanNotHasTextObj) & vbCrLf & ResourceControl.LoadResString(ConstAskCompleteThing), False, 0, "", "", "") = Windows.Forms.DialogResult.OK Then
            Call Me.ShowDesc()
        End If
        '
CleanUp:
        frm = Nothing
        Exit Sub
ErrorHandler: 
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume CleanUp
    End Sub
    
    ''' <summary>
    ''' Does nothing during load. Otherwise it rebuilds Op from the options before MakeDesc, so the
    ''' description shown always matches the current choices.
    ''' </summary>
    Private Sub ShowDesc()
        '
        If Me.m_bFormLoading Then Exit Sub
        '
        '
        Call SetRuleOp()
        '
        If Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            Me.m_oRuleNewCase.MakeDesc()
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            Me.m_oRuleDelCase.MakeDesc()
        End If
        '
        Call ModUiExpFunc.ShowRuleDescription(Me.rtxRule, Me.m_oRule.RuleDesc)
    End Sub
    
    ''' <summary>
    ''' Rebuilds m_sDTs from an empty list each time. It asks for only the created tables of the
    ''' target table; a Nothing result raises the repository's error, and each returned table name
    ''' is appended in order.
    ''' </summary>
    Private Sub GetDTsInfo()
        '
        Dim rtId As String
        Dim oTa As ESDBTables
        Dim oCond As CESType_FilterTable
        Dim oRepo As ESDBTableRepo

        rtId = "" : Me.m_sDTs = ""
        '
        If Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            rtId = Me.m_oRuleDelCase.RtIdDest
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            rtId = Me.m_oRuleNewCase.RtIdDest
        End If
        '
        oTa = New ESDBTables
        oRepo = New ESDBTableRepo() : oRepo.Connect(g_newConnState, "", "")
        oCond = New CESType_FilterTable() : oCond.rtId = rtId : oCond.createdOnly = True
        oTa = oRepo.GetAll(oCond, False, False)

        If oTa Is Nothing Then
            Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
        End If

        Dim i As Integer
        For i = 0 To oTa.Count - 1
            With oTa.Item(i)
                Call AppItemToList(.Name, Me.m_sDTs)
            End With
        Next
        '
    End Sub
    
    ''' <summary>
    ''' Tests the target table's name, not its id. It returns False (the default) after showing a
    ''' message and focusing the target-table button.
    ''' </summary>
    Private Function ValidRtName() As Boolean
        If Me.m_iRuleType = Enum_RuleType.esRuleType_NewCase Then
            If Me.m_oRuleNewCase.RtNameDest = "" Then
                Call ErrorControl.EchoMsg(ResourceControl.LoadResString(ConstAskCompleteThing))
                Me.cmdSelTmp.Focus()
                Exit Function
            End If
        ElseIf Me.m_iRuleType = Enum_RuleType.esRuleType_DeleteCase Then
            If Me.m_oRuleDelCase.RtNameDest = "" Then
                Call ErrorControl.EchoMsg(ResourceControl.LoadResString(ConstAskCompleteThing))
                Me.cmdSelTmp.Focus()
                Exit Function
            End If
        End If
        ValidRtName = True
    End Function
    
    ''' <summary>
    ''' Choosing temporary save re-enables quick open, which auto-commit disables.
    ''' </summary>
    Private Sub optTemp_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTemp.CheckedChanged
        '案件暂存不生效
        If Me.optTemp.Checked Then
            '工作流小助手一栏是否允许编辑,如果暂存不生效，则可编辑
            Me.chkQuickOpen.Enabled = True
        End If
    End Sub
    
    ''' <summary>
    ''' Auto-commit unchecks and locks quick open, so the two are never saved together.
    ''' </summary>
    Private Sub optAutoCommit_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAutoCommit.CheckedChanged
        '案件自动生效选中的时候，工作流小助手一栏不允许编辑
        If Me.optAutoCommit.Checked Then
            Me.chkQuickOpen.Checked = False
            Me.chkQuickOpen.Enabled = False
        End If
    End Sub
    
    ''' <summary>
    ''' The post-creation frame appears only when the target table has a workflow. On load, the
    ''' saved AutoCommit picks the option; after a target change, temporary save is chosen. A
    ''' workflow sender disables auto-commit and shows the label, which is why cmdOk rejects a
    ''' checked but disabled option.
    ''' </summary>
    Private Sub InitAutoCommit(ByVal formLoad As Boolean)
        '
        Dim oWFRepo As New cWorkflowRepo
        oWFRepo.Connect(g_newConnState, "", "")
        If oWFRepo.HasWorkflow(Me.m_oRuleNewCase.RtIdDest) Then
            '
            frmAfterNewCase.Visible = True
            If formLoad Then
                If Me.m_oRuleNewCase.AutoCommit Then
                    Me.optAutoCommit.Checked = True
                Else
                    Me.optTemp.Checked = True
                End If
            Else
                '工作流小助手，案件暂存时可以编辑，生效时直接创建案件
                chkQuickOpen.Enabled = True
                optTemp.Checked = True
            End If
            If oWFRepo.HasWorkflowSender(Me.m_oRuleNewCase.RtIdDest) Then
                Me.optAutoCommit.Enabled = False
                Me.LblAutoCommit.Visible = True
            Else
                Me.optAutoCommit.Enabled = True
                Me.LblAutoCommit.Visible = False
            End If
        Else
            ' With no workflow, auto-commit is unchecked, so cmdOk saves AutoCommit as False for
            ' this target.
            frmAfterNewCase.Visible = False
            chkQuickOpen.Enabled = True
            optAutoCommit.Checked = False
            Me.LblAutoCommit.Visible = False
        End If
        '
        oWFRepo = Nothing
    End Sub
End Class
