' Edits one new-word rule in a modal dialog, either creating it or loading an existing one by id,
' and saves it through the rule repository. ShowAndReturn stores the caller's arguments in fields
' before the Load handler runs; Load connects the repository, creates or loads the shared rule
' object and copies it into the controls. The destination-template, fill-manner and
' filter-condition dialogs all work on that one rule object, and each accepted change refreshes
' the description through ShowDesc, which also rebuilds Op from the operation options. OK
' validates, copies the remaining control values into the rule and adds or updates it, while Save
' As stores a renamed copy; the caller gets the rule back only when the dialog ends with OK.
Option Compare Text

Imports ESCore.CES.BaseObj
Imports ESCore.DataEntity
Imports ESFramework
Imports ESUtilities
Imports ESBasicClassExpand.ESMeta
Imports CLDBCommon
Imports ESBasicClass

Partial Friend Class frmDgn_RuleNewWord
    Inherits BaseDialogForm
    ''' <summary>
    ''' Empty means a new rule; Load derives m_bIsNew from this, and _Add replaces it with the id
    ''' the rule carries after a successful add.
    ''' </summary>
    Private m_sRuleId As String
    Private m_sRtId As String
    Private m_bHasWF As Boolean
    ''' <summary>
    ''' Task list handed to SetForm_RuleTasks to fill the workflow grid; used only when m_bHasWF is
    ''' set.
    ''' </summary>
    Private m_oWfTasks As cWfTasks
    ''' <summary>
    ''' Passed to the template-selection dialog so it can offer templates for this rule kind.
    ''' </summary>
    Private m_iRuleType As Enum_RuleType = Enum_RuleType.esNewWord
    Private m_bIsSaveAs As Boolean

    ''' <summary>
    ''' Data-table information passed to the filter-condition editor in cmdWhere_Click.
    ''' </summary>
    Private m_sDTs As String

    Private m_bIsNew As Boolean

    ''' <summary>
    ''' One repository per dialog; Load connects it before any GetOne, CheckUnique, Add or Update
    ''' call, so those must not run before Load.
    ''' </summary>
    Private m_oRepoNewWord As New cRuleNewWordRepo
    Private m_oRuleNewWord As cRuleNewWord
    ''' <summary>
    ''' True while Load fills the controls, so option CheckedChanged events fired by SetFormOp do
    ''' not reach ShowDesc and overwrite Op halfway through.
    ''' </summary>
    Private m_bFormLoading As Boolean

    ''' <summary>
    ''' The fields must be set before ShowDialog because the Load handler reads them. isSaveAs and
    ''' rule are written back only on OK; on Cancel the caller's values stay unchanged.
    ''' </summary>
    Public Function ShowAndReturn(Optional ByVal ruleId As String = "",
                                    Optional ByVal rtId As String = "", Optional rtName As String = "",
                                    Optional ByVal hasWF As Boolean = False, Optional ByRef wfTasks As cWfTasks = Nothing,
                                    Optional ByRef isSaveAs As Boolean = Nothing,
                                    Optional ByRef rule As cRuleNewWord = Nothing) As DialogResult

        m_bHasWF = hasWF
        m_sRtId = rtId
        m_sRuleId = ruleId
        m_oWfTasks = wfTasks

        ShowAndReturn = MyBase.ShowDialog()

        If ShowAndReturn = Windows.Forms.DialogResult.OK Then
            isSaveAs = m_bIsSaveAs
            rule = m_oRuleNewWord
        End If
    End Function

    Private Sub CmdCancle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancle.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Rebuilds Op from scratch out of the checked options, so it is empty when none is checked;
    ''' cmdOk_Click depends on that to reject a rule with no operation.
    ''' </summary>
    Private Sub SetRuleOp()
        Dim strOp As String = ""
        If _optOp_0.Checked Then
            AppItemToList(Enum_esAppliedOp.esUpdate, strOp, ResourceControl.LoadResString(48424), False)
        End If
        If _optOp_1.Checked Then
            AppItemToList(Enum_esAppliedOp.esInsertMultiple, strOp, ResourceControl.LoadResString(48430), False)
        End If
        If _optOp_3.Checked Then
            AppItemToList(Enum_esAppliedOp.esInsertSingle, strOp, ResourceControl.LoadResString(48436), False)
        End If
        m_oRuleNewWord.Op = strOp
    End Sub
    ''' <summary>
    ''' Checks run in a fixed order: name, destination template, fill manner, then operation, each
    ''' focusing the control to fix and leaving the dialog open. Errors raised by _Add or _Update
    ''' land in ErrHandler, so a failed save is reported and the dialog does not close with OK.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        On Error GoTo ErrHandler

        If Trim(Me.txtRuleName.Text) = "" Then
            EchoMsg(ResourceControl.LoadResString(48442, ResourceControl.sADM))
            Me.txtRuleName.Focus()
            Exit Sub
        End If

        If Not ValidRtName() Then
            Exit Sub
        End If

        If m_oRuleNewWord.FillManner.Count = 0 Then
            EchoMsg(ResourceControl.LoadResString(48476, ResourceControl.sADM))
            Me.cmdSetManner.Focus()
            Exit Sub
        End If

        m_oRuleNewWord.DistinctFromSelf = Me.chkDistinctFromSelf.Checked

        ' Op is built here instead of trusting the value set by the last ShowDesc, because the
        ' options may have changed since then.
        SetRuleOp()
        If String.IsNullOrEmpty(m_oRuleNewWord.Op) Then
            EchoMsg(ResourceControl.LoadResString(48510, ResourceControl.sADM))
            Me.tabs.SelectTab(Me.TabPage1)
            Exit Sub
        End If

        If String.IsNullOrEmpty(m_oRuleNewWord.Op) Then
            EchoMsg(ResourceControl.LoadResString(48544, ResourceControl.sADM))
            Me.tabs.SelectTab(Me.TabPage1)
            Exit Sub
        End If

        Dim strTids As String = ""
        Dim strTnames As String = ""
        Dim strMsg As String = ""

        ' With workflow, the grid supplies task ids and names through the ByRef arguments. A
        ' non-empty strMsg is a warning the user can override: Yes continues the save, while No
        ' (the default button) switches to the task tab and stops.
        If m_bHasWF Then
            strTids = GetRuleProp_Tids(Me.grd, strTnames, strMsg)
            If Len(strMsg) > 0 Then
                If MsgBox(strMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, ResourceControl.LoadResString(48578)) = vbNo Then
                    Me.tabs.SelectedIndex = 1
                    Exit Sub
                End If
            End If
        Else
            strTids = ""
            strTnames = ""
        End If

        With m_oRuleNewWord
            .RuleId = m_sRuleId
            .RuleName = PubFunc.ClearSpecChar(Me.txtRuleName.Text)
            .WftIds = strTids
            .WftNames = strTnames

            .UseIsNull = chkUseIsNull.Checked

            .AppHide = chkAppHide.Checked
            .AppMenu = chkAppMenu.Checked

        End With
        ' Rebuilds RuleDesc from the values just copied so the saved rule's description matches
        ' them.
        ShowDesc()

        Dim sMsg As String = ""
        If Not _CheckUnique(m_oRuleNewWord, sMsg) Then
            EchoMsg(sMsg)
            Me.txtRuleName.Focus()
            Exit Sub
        End If

        ' The choice between Add and Update comes from whether a rule id was passed in, not from
        ' the rule object's own RuleId.
        If m_bIsNew Then
            _Add()
        Else
            _Update()
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()


        Exit Sub
ErrHandler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Function _CheckUnique(ByVal r As cRuleBase, ByRef msg As String) As Boolean
        _CheckUnique = m_oRepoNewWord.CheckUnique(r, msg)
    End Function
    ''' <summary>
    ''' Raises the repository's error when nothing comes back, so Load's error handler reports it
    ''' and the form shows without a loaded rule.
    ''' </summary>
    Private Sub _GetOne(ByVal ruleId As String)
        m_oRuleNewWord = m_oRepoNewWord.GetOne(ruleId, False)
        If m_oRuleNewWord Is Nothing Then
            Call Err.Raise(m_oRepoNewWord.ErrNumber, , m_oRepoNewWord.ErrDescription)
        End If
    End Sub
    ''' <summary>
    ''' Errors are turned into a raised error so the calling handler's On Error path shows them.
    ''' </summary>
    Private Sub _Add()

        Dim succ As Boolean = False
        Dim errCode As Integer = 0
        Dim errDesc As String = ""
        succ = m_oRepoNewWord.Add(m_oRuleNewWord, Nothing)
        errCode = m_oRepoNewWord.ErrNumber
        errDesc = m_oRepoNewWord.ErrDescription
        If succ Then
            m_sRuleId = m_oRuleNewWord.RuleId
        Else
            Call Err.Raise(errCode, , errDesc)
        End If

    End Sub
    Private Sub _Update()
        Dim succ As Boolean = False
        Dim errCode As Integer = 0
        Dim errDesc As String = ""

        succ = m_oRepoNewWord.Update(m_oRuleNewWord, Nothing, "", "")
        errCode = m_oRepoNewWord.ErrNumber
        errDesc = m_oRepoNewWord.ErrDescription
        If Not succ Then
            Call Err.Raise(errCode, , errDesc)
        End If

    End Sub

    ''' <summary>
    ''' Saves the rule object as it stands; edits to the name box and check boxes are not copied
    ''' into it, since only cmdOk_Click does that.
    ''' </summary>
    Private Sub _SaveAs()

        Dim Msg As String = ResourceControl.LoadResString(48588, ResourceControl.sADM)
        Dim Display As String = ResourceControl.LoadResString(48626)
        Dim DefaultValue As String = m_oRuleNewWord.RuleName & ResourceControl.LoadResString(48636)
        Dim Tag As String = ""
        Dim IsQuryInput As Boolean = False
        Dim QueryInputIDRecordSelect As Boolean = False
        Dim newName As String = PubSelectFunc.InputText(Msg, Display, DefaultValue, Tag, IsQuryInput, QueryInputIDRecordSelect, False)
        If Len(newName) = 0 Then Exit Sub
        ' Under Option Compare Text this comparison ignores case, so renaming "Rule" to "rule"
        ' counts as the same name and cancels the copy.
        If newName = m_oRuleNewWord.RuleName Then Exit Sub


        ' Clearing the id before Add means the copy does not carry the id of the rule being
        ' edited.
        m_oRuleNewWord.RuleId = ""

        Dim oldName As String = m_oRuleNewWord.RuleName
        m_oRuleNewWord.RuleName = newName
        Dim succ As Boolean = False
        Dim errCode As Integer = 0
        Dim errDesc As String = ""
        succ = _SaveAs_NewWord(newName, oldName, errCode, errDesc)
        If Not succ Then
            EchoError(errCode, errDesc, Me.Text, True, 0)
            Exit Sub
        Else
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' On a uniqueness failure the old name is put back and False is returned without filling
    ''' errNumber or errDesc.
    ''' </summary>
    Private Function _SaveAs_NewWord(ByVal newName As String, ByVal oldName As String, ByRef errNumber As Integer, ByRef errDesc As String) As Boolean
        Dim sMsg As String = ""
        If Not m_oRepoNewWord.CheckUnique(m_oRuleNewWord, sMsg) Then
            EchoMsg(sMsg)
            m_oRuleNewWord.RuleName = oldName
            Exit Function
        End If

        _SaveAs_NewWord = m_oRepoNewWord.Add(m_oRuleNewWord, Nothing)
        errNumber = m_oRepoNewWord.ErrNumber
        errDesc = m_oRepoNewWord.ErrDescription

    End Function

    Private Sub cmdSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveAs.Click
        Call _SaveAs()
        ' Records whether the copy was saved; ShowAndReturn returns this to the caller as
        ' isSaveAs.
        m_bIsSaveAs = (Me.DialogResult = Windows.Forms.DialogResult.OK)
    End Sub

    Private Sub cmdSetManner_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetManner.Click
        ' The fill-manner dialog needs a destination template, so it is blocked until one is
        ' chosen.
        If Not ValidRtName() Then Exit Sub

        Dim frmDgn As New frmDgn_RuleWord_Fill
        If frmDgn.ShowAndReturn(m_oRuleNewWord) = Windows.Forms.DialogResult.OK Then
            ShowDesc()
        End If
        frmDgn = Nothing
    End Sub

    ''' <summary>
    ''' Order matters: InitForm removes the task tab before any workflow check, the repository
    ''' connects before _GetOne, and SetForm runs only for an existing rule. chkDistinctFromSelf
    ''' starts checked for new rules, and SetForm then overwrites it with the stored value.
    ''' </summary>
    Private Sub frmDgn_RuleWord_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrHandler

        m_bFormLoading = True

        m_bIsNew = (Len(m_sRuleId) = 0)

        InitForm()

        m_oRuleNewWord = New cRuleNewWord

        Me.chkDistinctFromSelf.Visible = True
        Me.chkDistinctFromSelf.Checked = True
        m_oRepoNewWord.Connect(g_newConnState, "", "")
        If m_bIsNew Then
            m_oRuleNewWord.RtId = m_sRtId
        Else
            Call _GetOne(m_sRuleId)
        End If

        If Not m_bIsNew Then
            SetForm()
        End If

        ' With workflow the update option is hidden and a loaded update choice moves to the
        ' multiple-insert option, so no hidden option remains checked.
        If m_bHasWF Then
            Call SetForm_RuleTasks(m_oRuleNewWord.WftNames, m_oWfTasks, Me.grd)
            _optOp_0.Visible = False
            _optOp_1.Text = ResourceControl.LoadResString(48644, ResourceControl.sADM)
            If _optOp_0.Checked Then
                _optOp_1.Checked = True
            End If
        End If

        ' Save As needs an existing rule to copy, so it is off for new ones.
        Me.cmdSaveAs.Enabled = Not m_bIsNew

        m_bFormLoading = False
        Exit Sub
ErrHandler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub

    Private Sub SetForm()

        If m_oRuleNewWord.RuleId = "" Then
            Call Err.Raise(-1, , ResourceControl.LoadResString(48674))
        End If
        With m_oRuleNewWord
            txtRuleName.Text = .RuleName
            ShowRuleDescription(Me.rtxRule, m_oRuleNewWord.RuleDesc)

            Me.chkUseIsNull.Checked = .UseIsNull

            Me.chkDistinctFromSelf.Checked = .DistinctFromSelf

        End With

        SetFormOp()

    End Sub
    ''' <summary>
    ''' Reads the stored Op back into the options; AppHide and AppMenu are loaded only when single
    ''' insert is present, matching _optOp_3_CheckedChanged, which clears them otherwise.
    ''' </summary>
    Private Sub SetFormOp()
        If ItemExists(Enum_esAppliedOp.esUpdate, m_oRuleNewWord.Op, ResourceControl.LoadResString(48690)) Then
            _optOp_0.Checked = True
        End If
        If ItemExists(Enum_esAppliedOp.esInsertMultiple, m_oRuleNewWord.Op, ResourceControl.LoadResString(48696)) Then
            _optOp_1.Checked = True
        End If
        If ItemExists(Enum_esAppliedOp.esInsertSingle, m_oRuleNewWord.Op, ResourceControl.LoadResString(48702)) Then
            _optOp_3.Checked = True

            Me.chkAppHide.Checked = m_oRuleNewWord.AppHide
            Me.chkAppMenu.Checked = m_oRuleNewWord.AppMenu
        End If

    End Sub
    Private Sub InitForm()
        InitForm_Tabs()

        ' Tab index 1 is the workflow task tab, which cmdOk_Click also selects by index.
        If Not m_bHasWF Then
            Me.tabs.TabPages.RemoveAt(1)
        End If
    End Sub
    Private Sub InitForm_Tabs()
        Me.TabPage1.Select()
    End Sub

    ''' <summary>
    ''' The app hide and menu flags apply only to single insert; unchecking it clears them so they
    ''' cannot be saved without it.
    ''' </summary>
    Private Sub _optOp_3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_3.CheckedChanged
        Me.chkAppHide.Enabled = Me._optOp_3.Checked
        Me.chkAppMenu.Enabled = Me._optOp_3.Checked
        If Not Me._optOp_3.Checked Then
            Me.chkAppMenu.Checked = False
            Me.chkAppHide.Checked = False
        End If

        ShowDesc()
    End Sub

    ''' <summary>
    ''' Options 0 and 1 are kept from both being checked by hand; neither handler touches option 3.
    ''' </summary>
    Private Sub _optOp_0_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_0.CheckedChanged
        If Me._optOp_0.Checked Then
            _optOp_1.Checked = False
        End If
        ShowDesc()
    End Sub

    Private Sub _optOp_1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_1.CheckedChanged
        If Me._optOp_1.Checked Then
            _optOp_0.Checked = False
        End If
        ShowDesc()
    End Sub

    Private Sub cmdSelTmp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelTmp.Click
        On Error GoTo ErrHandler
        Dim frmDgn As New frmDgn_Rule_SelTmp
        Dim succ As Boolean
        Dim strRtId As String = m_sRtId
        Dim strRtIdDest As String = ""
        Dim strRtNameDest As String = ""
        strRtIdDest = m_oRuleNewWord.RtIdDest
        strRtNameDest = m_oRuleNewWord.RtNameDest

        ' strRtIdDest and strRtNameDest start with the current destination so the selection dialog
        ' can show it.
        succ = (frmDgn.ShowAndReturn(strRtId, strRtIdDest, strRtNameDest, m_iRuleType) = Windows.Forms.DialogResult.OK)
        If succ Then
            m_oRuleNewWord.RtIdDest = strRtIdDest
            m_oRuleNewWord.RtNameDest = strRtNameDest

            ' Whenever the chosen destination differs from the source template, the filter and
            ' fill manner are cleared. Example: source "A" and destination "B" clear both;
            ' destination "A" keeps them. Option Compare Text makes the comparison ignore case.
            If Not String.IsNullOrEmpty(strRtId) AndAlso strRtId <> strRtIdDest Then
                m_oRuleNewWord.FilterCond = ""
                If m_oRuleNewWord.FillManner.Count > 0 Then
                    m_oRuleNewWord.FillManner.Clear()
                    m_oRuleNewWord.FillManner.MakeDesc()
                End If
            End If
            ShowDesc()
        End If
ExitProc:
        frmDgn = Nothing
        Exit Sub
ErrHandler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitProc
    End Sub

    Private Sub cmdWhere_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdWhere.Click

        If Not ValidRtName() Then Exit Sub

        Dim frmDgn As New frmDgn_Exp
        On Error GoTo ErrExit
        GetDTsInfo()
        ' Edits FilterCond for the template m_sRtId; on OK only the description is refreshed.
        If frmDgn.ShowAndReturn(m_oRuleNewWord.FilterCond, False, Enum_ExpDataType.esTypeString, Enum_esExpUseFor.esUseForRule, Enum_ExpDataType.esTypeString, m_sDTs, m_sRtId, ResourceControl.LoadResString(48708) & ResourceControl.LoadResString(48720) & ResourceControl.LoadResString(48730), False, 0, "", "", "", "") = Windows.Forms.DialogResult.OK Then
            ShowDesc()
        End If
ExitExit:
        frmDgn = Nothing

        Exit Sub
ErrExit:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitExit
    End Sub
    ''' <summary>
    ''' Calls SetRuleOp before MakeDesc so the description reflects the options currently checked.
    ''' </summary>
    Private Sub ShowDesc()
        If m_bFormLoading Then Exit Sub
        SetRuleOp()
        m_oRuleNewWord.MakeDesc()
        ShowRuleDescription(Me.rtxRule, m_oRuleNewWord.RuleDesc)
    End Sub
    Private Sub GetDTsInfo()

    End Sub


    ''' <summary>
    ''' Returns False by default and is True only once a destination template name is set; on
    ''' failure it focuses the template button.
    ''' </summary>
    Private Function ValidRtName() As Boolean
        If m_oRuleNewWord.RtNameDest = "" Then
            EchoMsg(ResourceControl.LoadResString(48746))
            Me.cmdSelTmp.Focus()
            Exit Function
        End If

        ValidRtName = True
    End Function

End Class
