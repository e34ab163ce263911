' Edits one detail rule, either an insert-detail or a delete-detail rule, in a modal dialog opened
' through ShowAndReturn. On load, the rule type picks the concrete rule object, and m_oRule points
' at that same object so that shared fields can be handled in one place. An existing rule is read
' from its repository and shown in the controls. Each option change is turned into an op code list
' and a fresh description through ShowDesc, which does nothing while loading. OK validates the
' input, checks the name is unique and then adds or updates through the matching repository, while
' Save As renames the rule and adds it as a copy.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports ESMbCore12
Imports Ocx11
Imports ESCore3
Imports ESMbCore
Imports ESMbLogic

Public Class frmDgn_RuleDet
    Inherits BaseDialogForm

    ''' <summary>
    ''' An empty id at load time marks the rule as new. Otherwise it is the key passed to _GetOne,
    ''' and cmdOk_Click writes it back into the rule.
    ''' </summary>
    Private m_sRuleId As String
    Private m_sRtId As String
    ''' <summary>
    ''' When set, the task tab stays, option 0 is hidden, and the task grid supplies WftIds and
    ''' WftNames on OK.
    ''' </summary>
    Private m_bHasWF As Boolean
    Private m_oWfTasks As cWfTasks
    ''' <summary>
    ''' Selects which concrete rule object and which repository every method uses. Any other value
    ''' leaves m_oRule as Nothing.
    ''' </summary>
    Private m_iRuleType As Enum_RuleType
    Private m_bIsSaveAs As Boolean

    Private m_bIsNew As Boolean
    ''' <summary>
    ''' Names of the tables related to the destination table, filled by GetDTsInfo and passed to the
    ''' fill and filter dialogs.
    ''' </summary>
    Private m_sDTs As String
    ''' <summary>
    ''' Cache of the destination table. Setting it to Nothing makes the next GetDTsInfo call reload
    ''' it.
    ''' </summary>
    Private m_oDTDest As ESDBTable
    Private m_oTabRepo As New ESDBTableRepo

    ''' <summary>
    ''' Refers to the same object as m_oRuleDelDet or m_oRuleInsDet, so a change made through either
    ''' reference is seen by both.
    ''' </summary>
    Private m_oRule As cRuleBase
    Private m_oRepoBase As New cRuleBaseRepo

    Private m_oRuleDelDet As cRuleDelDetail
    Private m_oRepoDel As New cRuleDelDetailRepo

    Private m_oRuleInsDet As cRuleInsDetail
    Private m_oRepoIns As New cRuleInsDetailRepo

    ''' <summary>
    ''' True during Load, so that CheckedChanged events fired while the controls are filled do not
    ''' run ShowDesc.
    ''' </summary>
    Private m_bFormLoading As Boolean

    ''' <summary>
    ''' Only isSaveAs and rule are written back, and only when the dialog returns OK. The rule
    ''' handed back is the object this dialog edited.
    ''' </summary>
    Public Function ShowAndReturn(ByRef ruleId As String, ByRef rtId As String, ByRef rtName As String, ByRef hasWF As Boolean, ByRef wfTasks As cWfTasks, ByVal ruleType As Enum_RuleType, ByRef isSaveAs As Boolean, Optional ByRef rule As cRuleBase = Nothing) As DialogResult
        m_sRuleId = ruleId
        m_sRtId = rtId
        m_bHasWF = hasWF

        m_oWfTasks = wfTasks

        m_iRuleType = ruleType
        m_bIsSaveAs = isSaveAs

        ShowAndReturn = Me.ShowDialog()
        If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
            isSaveAs = m_bIsSaveAs
            rule = m_oRule
        End If
    End Function

    Private Sub CmdCancle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancle.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Maps each checked option to an op code: _optOp_0 to 0, _optOp_1 to 1, _optOp_3 to 4,
    ''' _optOp_4 to 5, _optOp_2 to 2. Code 3 is added only with _optOp_2 and a checked chkOpUpd. For
    ''' example, _optOp_2 with chkOpUpd checked yields codes 2 and 3. SetFormOp reads the same
    ''' mapping back.
    ''' </summary>
    Private Sub SetRuleOp()
        Dim slstOp As String = ""

        If _optOp_0.Checked Then
            PubFunc.AppItemToList(CStr(0), slstOp)
        End If
        If _optOp_1.Checked Then
            PubFunc.AppItemToList(CStr(1), slstOp)
        End If

        If _optOp_3.Checked Then
            PubFunc.AppItemToList(CStr(4), slstOp)
        End If

        If _optOp_4.Checked Then
            PubFunc.AppItemToList(CStr(5), slstOp)
        End If

        If _optOp_2.Checked Then
            PubFunc.AppItemToList(CStr(2), slstOp)
            If chkOpUpd.CheckState = System.Windows.Forms.CheckState.Checked Then
                PubFunc.AppItemToList(CStr(3), slstOp)
            End If

        End If
        ' With no option checked this is empty, and cmdOk_Click then refuses to save.
        m_oRule.Op = slstOp
    End Sub

    Private Function ValidSetMan() As Boolean
        Dim s As String

        ' The resource text, with "1" removed by Replace, is the fragment the description must not
        ' contain.
        s = Replace(ResourceControl.LoadResString(MSG_RULE_SETMAN_CANTSAY, MSG_UNFORGETABLECHARS), 1, "")

        ' Special characters and line breaks are removed first, so a fragment split across lines
        ' is still found. The match ignores case.
        Dim sDesc As String = Replace(PubFunc.ClearSpecChar(m_oRule.RuleDesc), vbCrLf, "")

        '修改尾部不能有此字符的判断，改为包含此字符就提示
        If (InStr(sDesc, s, CompareMethod.Text) <> 0) Then
            ' The function keeps its default False here, which stops the caller.
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ERR_DES_KEEP_SCOPE))
        Else
            ValidSetMan = True
        End If
    End Function

    ''' <summary>
    ''' Steps run in this order: destination table, description fragment, name, op codes, workflow
    ''' tasks, copy into the rule, uniqueness, then save. Errors raised by _Add or _Update land in
    ''' ErrProc, so the dialog stays open.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Dim wfts As String
        Dim wfNames As String
        Dim wfMsg As String
        On Error GoTo ErrProc

        If ValidDtName() = False Then Exit Sub
        If ValidSetMan() = False Then Exit Sub

        If Trim(txtRuleName.Text) = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ERR_PRIVRULE_NONAME))
            txtRuleName.Focus()
            Exit Sub
        End If

        ' Must run before the empty-op check, because Op is rebuilt only from the option controls.
        SetRuleOp()

        If String.IsNullOrEmpty(m_oRule.Op) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ERR_PRIVRULE_NO_OP))
            tabs.SelectTab(TabPage1)
            Exit Sub
        End If

        wfNames = ""
        wfMsg = ""
        If m_bHasWF Then
            ' Reads the task grid and returns the task ids, filling wfNames and wfMsg by
            ' reference. A non-empty message needs the user's consent, with No as the default
            ' button, and No returns to the task tab.
            wfts = GetRuleProp_Tids(grd, wfNames, wfMsg)

            If Len(wfMsg) > 0 Then
                If MsgBox(wfMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                    tabs.SelectedIndex = 1
                    Exit Sub
                End If

            End If
        Else
            wfts = ""
            wfNames = ""
        End If
        'OK 已选中，下面存储
        With m_oRule
            ' Restores the id from m_sRuleId, so an id cleared by a failed Save As does not carry
            ' into a normal save.
            .RuleId = m_sRuleId
            .RuleName = PubFunc.ClearSpecChar(txtRuleName.Text)
            .WftIds = wfts
            .WftNames = wfNames
            .UseIsNull = (chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked)
            .UpdTmpCase = (chkUpdTmpCase.CheckState = System.Windows.Forms.CheckState.Checked)
            .UpdWfHisData = (chkUpdWfHisData.CheckState = System.Windows.Forms.CheckState.Checked)

            .AppHide = chkAppHide.Checked
            .AppMenu = chkAppMenu.Checked

            ' Rebuilds the op codes and the description from the values just copied, so the saved
            ' description matches them.
            ShowDesc()
        End With

        Dim msg As String = ""
        ' The name is checked for uniqueness only after RuleName has been updated from the text
        ' box.
        If Not _CheckUnique(msg) Then
            ErrorControl.EchoMsg(msg)
            txtRuleName.Focus()
            Exit Sub
        End If

        If m_bIsNew Then
            _Add()
        Else
            _Update()
        End If

        Close()
        DialogResult = System.Windows.Forms.DialogResult.OK
        Exit Sub
ErrProc:
        ErrorControl.EchoError(Err.Number, Err.Description, Text, True, 0)
    End Sub

    ''' <summary>
    ''' Unlike OK, this path does not check the destination table first. The flag is set only when
    ''' _SaveAs ended with OK.
    ''' </summary>
    Private Sub cmdSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveAs.Click
        ' 1.取新名称
        ' 2.验证名称是否可用
        '   2.1 更新RuleName
        '   2.2 更新RuleId
        If ValidSetMan() = False Then Exit Sub
        _SaveAs()
        If Me.DialogResult = System.Windows.Forms.DialogResult.OK Then
            m_bIsSaveAs = True
        End If
    End Sub

    '复制
    Private Sub _SaveAs()
        Dim s As String
        s = ResourceControl.LoadResString(UI_MSG_TITLE_SAVEAS, WARNING01_ASK)
        Dim sItem As String = ResourceControl.LoadResString(UI_MSG_ITEM_SAVEAS)
        Dim sTitle As String = m_oRule.RuleName & UI_MSG_POSTITEM_SUFFIX_CP
        Dim sDef As String = ""
        Dim bShowMax As Boolean = False
        Dim bShowMin As Boolean = False
        Dim bCanNull As Boolean = False
        Dim sNewName As String
        sNewName = PubSelectFunc.InputText(s, sItem, sTitle, sDef, bShowMax, bShowMin, bCanNull)
        If Len(sNewName) = 0 Then Exit Sub
        If sNewName = m_oRule.RuleName Then Exit Sub
        Dim oldName As String

        ' The copy is checked and added with an empty id. If the uniqueness check fails, only the
        ' name is restored and the id stays empty until cmdOk_Click resets it.
        m_oRule.RuleId = ""

        oldName = m_oRule.RuleName
        m_oRule.RuleName = sNewName
        Dim bSuccess As Boolean = False
        Dim errNumber As Integer = 0
        Dim errDesc As String = ""
        ' For any other rule type bSuccess stays False, and the error report gets number 0 and
        ' empty text.
        If m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            bSuccess = _SaveAs_InsDet(sNewName, oldName, errNumber, errDesc)
        ElseIf m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            bSuccess = _SaveAs_DelDet(sNewName, oldName, errNumber, errDesc)
        End If
        ' A failed uniqueness check in the helpers also returns False, so this report follows
        ' their message using the zero and empty values left in errNumber and errDesc.
        If bSuccess = False Then
            ErrorControl.EchoError(errNumber, errDesc, Me.Text, True, 0)
            Exit Sub
        Else
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' m_oRule and m_oRuleInsDet are the same object, so the uniqueness check sees the new name and
    ''' Add stores the renamed rule. After a failed check the function returns its default False.
    ''' </summary>
    Private Function _SaveAs_InsDet(ByVal newName As String, ByVal oldName As String, ByRef errNumber As Integer, ByRef errDesc As String) As Boolean
        Dim ret As Boolean
        Dim msg = ""

        If m_oRepoIns.CheckUnique(m_oRule, msg) = False Then
            ErrorControl.EchoMsg(msg)
            m_oRule.RuleName = oldName
        Else
            ret = False
            ret = m_oRepoIns.Add(m_oRuleInsDet)
            errNumber = m_oRepoIns.ErrNumber
            errDesc = m_oRepoIns.ErrDescription
            Return ret

        End If
    End Function

    ''' <summary>
    ''' Same flow as _SaveAs_InsDet, using the delete repository and m_oRuleDelDet.
    ''' </summary>
    Private Function _SaveAs_DelDet(ByVal newName As String, ByVal oldName As String, ByRef errNumber As Integer, ByRef errDesc As String) As Boolean
        Dim ret As Boolean

        Dim msg = ""

        If m_oRepoDel.CheckUnique(m_oRule, msg) = False Then
            ErrorControl.EchoMsg(msg)
            m_oRule.RuleName = oldName
        Else
            ret = False
            ret = m_oRepoDel.Add(m_oRuleDelDet)
            errNumber = m_oRepoDel.ErrNumber
            errDesc = m_oRepoDel.ErrDescription
            Return ret

        End If

    End Function

    ''' <summary>
    ''' Only insert rules show this button. The fill dialog edits the SetManner collection directly
    ''' and is given the destination table and the related table names.
    ''' </summary>
    Private Sub cmdSetManner_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetManner.Click
        If ValidDtName() = False Then Exit Sub

        Dim fm As frmDgn_RuleU_Fill

        fm = New frmDgn_RuleU_Fill

        On Error GoTo ErrProc

        ' Fills m_oDTDest and m_sDTs if the cache is empty, since the fill dialog needs both.
        GetDTsInfo()
        Select Case fm.ShowAndReturn(m_oRuleInsDet.SetManner, m_sRtId, m_oDTDest, m_sDTs, Enum_RuleType.g_iRtInsDet)
            Case System.Windows.Forms.DialogResult.OK
                ShowDesc()
        End Select

ExitProc:
        fm = Nothing

        Exit Sub
ErrProc:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        ' Resumes at ExitProc so that the dialog reference is released on errors too.
        Resume ExitProc

    End Sub

    Private Sub frmDgn_RuleDet_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        On Error GoTo Errhandle
        m_bFormLoading = True

        ' An empty rule id from the caller means a new rule.
        m_bIsNew = Len(m_sRuleId) = 0

        ' Removes the task tab before anything else refers to the tabs.
        InitForm()
        If m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            ' A fresh object is created for both new and existing rules. For an existing rule,
            ' _GetOne replaces it with the one read from the repository.
            m_oRuleDelDet = New cRuleDelDetail
            m_oRule = m_oRuleDelDet

            Me.Text = ResourceControl.LoadResString(MENU_FILL_DEL, WARNING02_SETPROP)
        ElseIf m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            m_oRuleInsDet = New cRuleInsDetail
            m_oRule = m_oRuleInsDet

            Me.Text = ResourceControl.LoadResString(MENU_FILL_INS, WARNING02_SETPROP)
        End If

        ' Update-as-well, roll back, fill manner and option 4 are shown only for the rule type
        ' that uses them.
        chkOpUpd.Visible = (m_iRuleType = Enum_RuleType.g_iRtDelDet)

        chkRollBack.Visible = (m_iRuleType = Enum_RuleType.g_iRtInsDet)
        Picture1.Visible = (m_iRuleType = Enum_RuleType.g_iRtInsDet)

        cmdSetManner.Visible = (m_iRuleType = Enum_RuleType.g_iRtInsDet)

        _optOp_4.Visible = (m_iRuleType = Enum_RuleType.g_iRtInsDet)
        If _optOp_4.Visible Then
            If m_bHasWF Then
                ' Moves option 4 because option 0 is hidden later when workflow is used.
                _optOp_4.Location = New System.Drawing.Point(242, 32)
            End If
        End If

        _Connect()

        ' A new rule only gets its owning id. An existing one is loaded and raises into Errhandle
        ' if it is not found.
        If m_bIsNew Then
            m_oRule.RtId = m_sRtId
        Else
            _GetOne(m_sRuleId)
        End If

        ' Existing rules also load the destination table now, so the fill and filter dialogs have
        ' m_sDTs ready.
        If m_bIsNew = False Then
            SetForm()
            GetDTsInfo()
        End If

        ' The roll back box and its picture stay visible only if the box starts checked.
        If (m_iRuleType = Enum_RuleType.g_iRtInsDet) Then
            If (chkRollBack.CheckState = System.Windows.Forms.CheckState.Unchecked) Then
                Picture1.Visible = False
                chkRollBack.Visible = False
            End If
        End If

        ' With workflow, option 0 is hidden and options 1 and 2 are relabelled. A rule stored with
        ' code 0 is switched to option 1, so the next save stores code 1 instead.
        If m_bHasWF Then
            SetForm_RuleTasks(m_oRule.WftNames, m_oWfTasks, grd)
            '检查原优先为无构件时，改为优先我有任务时。值要变化
            '将无构件隐藏
            _optOp_0.Visible = False
            _optOp_1.Text = ResourceControl.LoadResString(UI_DESC_HV_TASK)
            _optOp_2.Text = ResourceControl.LoadResString(UI_DESC_CONTAIN_TASK)

            If _optOp_0.Checked Then
                _optOp_1.Checked = True
            End If
            chkOpUpd.Visible = False
        End If

        ' Save As needs an existing rule to copy.
        cmdSaveAs.Enabled = Not m_bIsNew
        m_bFormLoading = False
        Exit Sub
Errhandle:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>
    ''' Both repositories are connected whatever the rule type. The table repository is connected
    ''' separately in GetDTsInfo.
    ''' </summary>
    Private Sub _Connect()
        m_oRepoIns.Connect(g_newConnState)
        m_oRepoDel.Connect(g_newConnState)

    End Sub
    ''' <summary>
    ''' Replaces both the type-specific field and m_oRule with the object returned by the
    ''' repository. Nothing raises the repository's error number and text.
    ''' </summary>
    Private Sub _GetOne(ByVal ruleId As String)
        Dim errNum As Integer = 0
        Dim msg As String = ""

        If m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            m_oRuleInsDet = m_oRepoIns.GetOne(ruleId)
            Me.m_oRule = m_oRuleInsDet
            errNum = m_oRepoIns.ErrNumber
            msg = m_oRepoIns.ErrDescription
        ElseIf m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            m_oRuleDelDet = m_oRepoDel.GetOne(ruleId)
            Me.m_oRule = m_oRuleDelDet
            errNum = m_oRepoDel.ErrNumber
            msg = m_oRepoDel.ErrDescription

        End If
        If m_oRule Is Nothing Then
            Err.Raise(errNum, , msg)
        End If
    End Sub

    ''' <summary>
    ''' Returns False for any other rule type and leaves msg unchanged.
    ''' </summary>
    Private Function _CheckUnique(ByRef msg As String) As Boolean
        Dim ret As Boolean = False
        If m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            ret = m_oRepoIns.CheckUnique(Me.m_oRuleInsDet, msg)
        ElseIf m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            ret = m_oRepoDel.CheckUnique(Me.m_oRuleDelDet, msg)

        End If
        Return ret
    End Function
    'getone 将rule放入正确的private变量中，add 则会把变量放入 rule中。发报错信息。
    Private Sub _Add()
        Dim ret As Boolean
        Dim errNum As Integer = 0
        Dim msg As String = ""
        ret = False
        If m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            ret = m_oRepoIns.Add(m_oRuleInsDet)
            Me.m_oRule = m_oRuleInsDet
            errNum = m_oRepoIns.ErrNumber
            msg = m_oRepoIns.ErrDescription

        ElseIf m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            ret = m_oRepoDel.Add(m_oRuleDelDet)
            Me.m_oRule = m_oRuleDelDet
            errNum = m_oRepoDel.ErrNumber
            msg = m_oRepoDel.ErrDescription

        End If

        If ret = False Then
            Err.Raise(errNum, , msg)
        End If

    End Sub

    ''' <summary>
    ''' Same error flow as _Add, but the object references are left unchanged.
    ''' </summary>
    Private Sub _Update()
        Dim ret As Boolean
        Dim errNum As Integer = 0
        Dim msg As String = ""
        ret = False

        If m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            ret = m_oRepoIns.Update(m_oRuleInsDet)
            errNum = m_oRepoIns.ErrNumber
            msg = m_oRepoIns.ErrDescription

        ElseIf m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            ret = m_oRepoDel.Update(m_oRuleDelDet)
            errNum = m_oRepoDel.ErrNumber
            msg = m_oRepoDel.ErrDescription

        End If

        If ret = False Then
            Err.Raise(errNum, , msg)
        End If
    End Sub

    ''' <summary>
    ''' A loaded rule without an id is treated as not found and raises.
    ''' </summary>
    Private Sub SetForm()
        If m_oRule.RuleId = "" Then
            Err.Raise(-1, , ResourceControl.LoadResString(ERR_PRIVRULE_GET_NONE))
        End If
        '【修改要点】：所有的字段都使用m_oRule
        '对象类型不同的也都使用m_oRule

        With m_oRule
            txtRuleName.Text = .RuleName

            ShowRuleDescription(rtxRule, m_oRule.RuleDesc)
            chkUseIsNull.Checked = .UseIsNull
            chkUpdTmpCase.Checked = .UpdTmpCase
            chkUpdWfHisData.Checked = .UpdWfHisData
        End With

        SetFormOp()

    End Sub

    ''' <summary>
    ''' Reverses the SetRuleOp mapping. chkOpUpd is enabled and set only when code 2 is present, and
    ''' AppHide and AppMenu are loaded only with code 4.
    ''' </summary>
    Private Sub SetFormOp()
        chkOpUpd.Enabled = False

        If PubFunc.ItemExists(CStr(0), m_oRule.Op) Then
            _optOp_0.Checked = True
        End If
        If PubFunc.ItemExists(CStr(1), m_oRule.Op) Then
            _optOp_1.Checked = True
        End If

        If PubFunc.ItemExists(CStr(4), m_oRule.Op) Then
            _optOp_3.Checked = True
            chkAppHide.Checked = m_oRule.AppHide
            chkAppMenu.Checked = m_oRule.AppMenu

        End If

        If PubFunc.ItemExists(CStr(5), m_oRule.Op) Then
            _optOp_4.Checked = True
        End If
        If PubFunc.ItemExists(CStr(2), m_oRule.Op) Then
            _optOp_2.Checked = True
            chkOpUpd.Enabled = True
            chkOpUpd.Checked = PubFunc.ItemExists(CStr(3), m_oRule.Op)
        End If

    End Sub

    ''' <summary>
    ''' Tab index 1 is the task grid tab, which cmdOk_Click selects after a task warning.
    ''' </summary>
    Private Sub InitForm()
        If m_bHasWF = False Then tabs.TabPages.RemoveAt(1)

    End Sub

    ''' <summary>
    ''' The sender is read late-bound. Only the option being checked refreshes the description, so
    ''' one switch does not run ShowDesc twice through this handler.
    ''' </summary>
    Private Sub optOp_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optOp.CheckedChanged
        If eventSender.Checked Then
            On Error GoTo ErrHandler

            ShowDesc()
        End If
        Exit Sub
ErrHandler:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub

    ''' <summary>
    ''' Shared by options 2, 3 and 4. The app hide and menu boxes are enabled only with option 3 and
    ''' are cleared otherwise, and chkOpUpd follows option 2.
    ''' </summary>
    Private Sub _optOp_3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_2.CheckedChanged, _optOp_3.CheckedChanged, _optOp_4.CheckedChanged
        chkAppHide.Enabled = _optOp_3.Checked
        chkAppMenu.Enabled = _optOp_3.Checked

        If _optOp_3.Checked = False Then
            chkAppMenu.Checked = False
            chkAppHide.Checked = False
        End If
        chkOpUpd.Enabled = _optOp_2.Checked

        ShowDesc()

    End Sub
    ''' <summary>
    ''' Options 0 and 1 exclude each other. Unchecking the other fires its handler, which only calls
    ''' ShowDesc again.
    ''' </summary>
    Private Sub _optOp_0_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _optOp_0.CheckedChanged
        If _optOp_0.Checked Then
            _optOp_1.Checked = False
        End If
        ShowDesc()

    End Sub

    Private Sub _optOp_1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _optOp_1.CheckedChanged
        If _optOp_1.Checked Then
            _optOp_0.Checked = False
        End If
        ShowDesc()

    End Sub

    ''' <summary>
    ''' Opens the table picker with the current destination. Insert rules also pass whether a
    ''' matcher exists and the matcher itself. On OK, s(4) holds the matcher, which only insert
    ''' rules use.
    ''' </summary>
    Private Sub cmdSelTab_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelTab.Click
        Dim fm As frmDgn_Rule_TableOnTmp
        fm = New frmDgn_Rule_TableOnTmp
        Dim oldDtName As String = ""
        On Error GoTo ErrProc
        If m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            With m_oRuleDelDet
                oldDtName = .DtNameDest
                fm.SetPubVar(.DtIdDest, .DtNameDest, .RtIdDest, .RtNameDest)
            End With
        ElseIf m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            With m_oRuleInsDet
                oldDtName = .DtNameDest
                fm.SetPubVar(.DtIdDest, .DtNameDest, .RtIdDest, .RtNameDest, (.Matcher <> ""), .Matcher)
            End With
        End If

        If fm.ShowAndReturn(m_sRtId, Me.m_iRuleType) = System.Windows.Forms.DialogResult.OK Then
            Dim s(5) As String
            Dim bChanged As Boolean

            fm.GetPubVar(s(0), s(1), s(2), s(3), s(4))

            If m_iRuleType = Enum_RuleType.g_iRtDelDet Then
                With m_oRuleDelDet
                    .DtIdDest = s(0)
                    .DtNameDest = s(1)
                    .RtIdDest = s(2)
                    .RtNameDest = s(3)
                    ' The change is detected by comparing destination names, not ids.
                    bChanged = (oldDtName <> .DtNameDest)
                End With
            ElseIf m_iRuleType = Enum_RuleType.g_iRtInsDet Then
                With m_oRuleInsDet
                    .DtIdDest = s(0)
                    .DtNameDest = s(1)
                    .RtIdDest = s(2)
                    .RtNameDest = s(3)
                    .Matcher = s(4)
                    bChanged = (oldDtName <> .DtNameDest)
                End With
            End If

            Dim sOldDts As String
            Dim sChangeDt As String
            Dim ex As New cExpressionWrapper
            Dim strCond As String

            ' A new destination empties the cache so GetDTsInfo reloads it. Fill manners on an
            ' insert rule are cleared only when a table was chosen before.
            If bChanged Then
                m_oDTDest = Nothing
                If oldDtName <> "" Then
                    If m_iRuleType = Enum_RuleType.g_iRtInsDet Then
                        With m_oRuleInsDet
                            If .SetManner.Count > 0 Then
                                .SetManner.Clear()
                                .SetManner.MakeDesc()
                            End If
                        End With
                        '修改表后，需要做的其他工作
                    End If

                End If
                ' With no earlier list this is the first selection, so no filter rewrite is
                ' needed.
                sOldDts = m_sDTs
                GetDTsInfo()
                If sOldDts <> "" And sOldDts <> m_sDTs Then
                    '查找不相关的表
                    sChangeDt = PubFunc.SetMinus(sOldDts, m_sDTs)
                    If sChangeDt <> "" Then
                        '修改过滤条件
                        ex.Conn(g_newConnState)
                        If m_iRuleType = Enum_RuleType.g_iRtDelDet Then
                            With m_oRuleDelDet
                                If .FilterCond <> "" Then
                                    strCond = m_oRule.FilterCond
                                    ex.setRt(m_sRtId)

                                    ex.removeDt(sChangeDt, strCond, Enum_ExpDataType.EXP_D_TABLE)
                                    m_oRule.FilterCond = strCond
                                End If
                            End With
                        ElseIf m_iRuleType = Enum_RuleType.g_iRtInsDet Then
                            With m_oRuleInsDet
                                If .FilterCond <> "" Then
                                    strCond = m_oRule.FilterCond
                                    ex.setRt(m_sRtId)
                                    ex.removeDt(sChangeDt, strCond, Enum_ExpDataType.EXP_D_TABLE)
                                    m_oRule.FilterCond = strCond
                                End If

                            End With
                        End If

                    End If
                End If
            End If

            ShowDesc()
        End If
ExitProc:
        fm = Nothing
        Exit Sub
ErrProc:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitProc

    End Sub

    ''' <summary>
    ''' Edits FilterCond in the expression dialog using the related table names. rslt is tested as a
    ''' number, so any result other than None refreshes the description.
    ''' </summary>
    Private Sub cmdWhere_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdWhere.Click
        If ValidDtName() = False Then Exit Sub

        Dim fm As frmDgn_Exp
        fm = New frmDgn_Exp

        Dim rslt As DialogResult
        On Error GoTo ErrProc

        GetDTsInfo()

        With m_oRule
            rslt = fm.ShowAndReturn(.FilterCond, False, Enum_ExpDataType.EXP_D_TABLE, Enum_esExpUseFor.EXP_UF_CONDITION, Enum_ExpDataType.EXP_D_TABLE, m_sDTs, m_sRtId, ResourceControl.LoadResString(MSG_RULE_KEEPER_FILTER) & ResourceControl.LoadResString(WARNING24_SETFILTER))

            If rslt Then
                ShowDesc()
            End If

        End With

ExitProc:
        fm = Nothing

        Exit Sub
ErrProc:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitProc

    End Sub

    ''' <summary>
    ''' The rule object is used late-bound so both rule types share one path. Work is done only when
    ''' the cache is empty, and the destination id is replaced by the id of the table actually
    ''' loaded.
    ''' </summary>
    Private Sub GetDTsInfo()
        Dim obj As Object = Nothing
        If m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            obj = Me.m_oRuleDelDet
        ElseIf m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            obj = Me.m_oRuleInsDet
        End If

        If m_oDTDest Is Nothing Then
            m_oDTDest = New ESDBTable
            m_oTabRepo.Connect(g_newConnState)
            m_oDTDest = m_oTabRepo.GetOne(obj.DtIdDest)

            If m_oDTDest Is Nothing Then
                Err.Raise(m_oTabRepo.ErrNumber, , m_oTabRepo.ErrDescription)
            End If

            '修改表ID的值为用户选择的表ID，对于保存无效
            obj.DtIdDest = m_oDTDest.Id

            ' When the repository finds no related names, the destination table name alone is
            ' used. The error check comes after the fallback, so it also covers this call.
            m_sDTs = m_oTabRepo.GetRelaDtNames(obj.DtIdDest, m_oDTDest.Name)
            If m_sDTs = "" Then
                m_sDTs = m_oDTDest.Name
            End If

            If m_oTabRepo.ErrNumber <> 0 Then
                Err.Raise(m_oTabRepo.ErrNumber, , m_oTabRepo.ErrDescription)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the op codes, lets the concrete rule make its description from them, then shows it.
    ''' During load nothing happens.
    ''' </summary>
    Private Sub ShowDesc()
        If m_bFormLoading Then Exit Sub
        SetRuleOp()
        If m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            m_oRuleInsDet.MakeDesc()
        ElseIf m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            m_oRuleDelDet.MakeDesc()
        End If

        ShowRuleDescription(rtxRule, m_oRule.RuleDesc)
    End Sub

    ''' <summary>
    ''' Both rule types need a destination table, and focus goes to the table button when none is
    ''' chosen. Any other rule type passes.
    ''' </summary>
    Private Function ValidDtName() As Boolean
        If m_iRuleType = Enum_RuleType.g_iRtInsDet Then
            If m_oRuleInsDet.DtNameDest = "" Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(ERR_NODEST_TABLE))
                Me.cmdSelTab.Focus()
                Return False
            End If
        ElseIf m_iRuleType = Enum_RuleType.g_iRtDelDet Then
            If m_oRuleDelDet.DtNameDest = "" Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(ERR_NODEST_TABLE))
                Me.cmdSelTab.Focus()
                Return False
            End If
        End If
        Return True
    End Function
End Class
