' Edits the properties of one table field in a modal dialog. ShowAndReturn stores the field, its
' table and the table collection before ShowDialog, so that Load can fill the combo boxes and then
' copy the field's values into the controls. Change handlers keep related controls consistent, for
' example adding or removing the fingerprint tab page and showing only the inputs for the chosen
' comparison source. On OK, Valid checks the input, the control values are written into m_oRf and
' saved over a new connection, and the public flags m_bNameChanged and m_bRngChanged tell the
' caller what changed.
Option Compare Text
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Friend Class frmDgn_FldProp
	Inherits BaseDialogForm
	'================================================================
	'功能：字段属性设置窗体
	'================================================================
	
    Public m_bRngChanged As Boolean '记录数据域或者数据类型是否改过
	
	''' <summary>
	''' Assigned only in ShowAndReturn. Load and every handler read it, so opening the form with a
	''' bare ShowDialog sends Load to its error handler, which disables OK.
	''' </summary>
	Private m_oRf As ESRtField '当前使用的字段
	Private m_oRt As ESRtTable  '所在表
    ''' <summary>
    ''' Created with the form and connected in Load. Valid uses it for the name and alias uniqueness
    ''' checks, and CmdOk_Click uses it to remove existing fingerprint verification data.
    ''' </summary>
    Private m_oRepo As New ESRtFieldRepo '字段数据访问对象
	''' <summary>
	''' Copied to tabs.SelectedIndex in Load before SetForm runs, and SetForm may then remove the
	''' third tab page.
	''' </summary>
	Private m_iFocusTab As Integer '进入窗体时，需要显示的选项卡（基本属性和附加属性）
    ''' <summary>
    ''' Set to True only in CmdOk_Click, when the entered name differs from the field's name.
    ''' Nothing here resets it.
    ''' </summary>
    Public m_bNameChanged As Boolean '记录字段名称是否改过
    Private m_oTabs As ESRtTables 
    ''' <summary>
    ''' Replaced in Load by SimpleQry.GetDataDomains(). InitCboDataType reads it by index; the other
    ''' methods look domains up by the combo's displayed text.
    ''' </summary>
    Private m_oDDs As New ESDataDomains '用到的数据域集合，用来显示界面数据类型下拉选择框
	
    ''' <summary>
    ''' Holds the third tab page (index 2), captured in SetForm before it may be removed, so
    ''' ChkInputFinger_CheckedChanged can insert the same page again.
    ''' </summary>
    Private m_oTabPage As TabPage

    '指派需要使用到的值
    Public Function ShowAndReturn(ByRef oRf As ESRtField, _
                            ByVal oRt As ESRtTable, _
                            ByVal oTabs As ESRtTables, _
                            ByVal iFocusTab As Integer) As System.Windows.Forms.DialogResult
        ' The fields must be set before ShowDialog, because the Load handler runs inside
        ' ShowDialog and reads them.
        m_oRf = oRf
        m_oRt = oRt
        m_oTabs = oTabs
        m_iFocusTab = iFocusTab
        ShowAndReturn = ShowDialog()
        If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
            ' The ByRef argument is reassigned only on OK. CmdOk_Click sets OK only after the save
            ' succeeds.
            oRf = m_oRf
        End If
    End Function

	Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdCancel.Click

		DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
		
	End Sub
	
	''' <summary>
	''' Returns True only when control reaches the end. Every Exit Function before that leaves the
	''' default False. Each failure shows a message, and most also switch to the tab holding the bad
	''' control and focus it. Checks run in order: name, alias, then fingerprint settings.
	''' </summary>
	Private Function Valid() As Boolean
        Dim ErrMsg As String
		'======================================================================
		'目的：检查界面上的信息是否满足要求
		'======================================================================

        Dim strNewName As String = PubFunc.ClearSpecChar(txtFldName.Text)
        ' The cleaned text is written back so that CmdOk_Click, which reads txtFldName.Text, saves
        ' the cleaned name.
        txtFldName.Text = strNewName
        If strNewName = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(26578)) '//请输入字段的名称
            tabs.SelectedIndex = 0
            txtFldName.Focus()
            Exit Function
        End If

		'如果字段名称变了，要检查是不是符合规范
        If strNewName <> m_oRf.Name Then
			
			'检查用户填入的name是否符合标识符名称的规范
            ErrMsg = ""
            ' Reached only when the cleaned name differs from the current name. Under Option
            ' Compare Text this comparison ignores case, so a change of letter case alone skips
            ' these checks.
            If Not Valid_ObjName(strNewName, ErrMsg) Then
                ErrorControl.EchoMsg(ErrMsg)
                tabs.SelectedIndex = 0
                txtFldName.Focus()
                Exit Function
            End If

			'检查名字是否有重复
            If Not m_oRepo.CheckUnique(m_oRf, strNewName) Then
                ' CheckUnique returns False both for a duplicate and for a failure. A nonzero
                ' ErrNumber marks the failure case, which only shows the error and does not switch
                ' tabs.
                If m_oRepo.ErrNumber Then '发生了错误
                    ErrorControl.EchoMsg(m_oRepo.ErrDescription)
                    Exit Function
                Else '发现重复的了
                    tabs.SelectedIndex = 0
                    txtFldName.Focus()
                    ErrorControl.EchoMsg(ErrorControl.ErrMsg(25673, strNewName, m_oRt.Name))
                    Exit Function
                End If
            End If
		End If

		'检查别名是否有重复
        ErrMsg = ""
        ' The cleaned alias is written back. An empty alias, or one equal to the current alias
        ' under the case-insensitive comparison, skips all alias checks.
        txtAlias.Text = PubFunc.ClearSpecChar(txtAlias.Text)
        If txtAlias.Text <> "" Then
            If m_oRf.Alias <> txtAlias.Text Then
                If Not Valid_ObjName(txtAlias.Text, ErrMsg) Then
                    ErrorControl.EchoMsg(ErrMsg)
                    tabs.SelectedIndex = 1
                    txtAlias.Focus()
                    Exit Function
                Else
                    '检查名字是否有重复
                    If Not m_oRepo.CheckUnique(m_oRf, txtAlias.Text) Then
                        If m_oRepo.ErrNumber Then '发生了错误
                            ErrorControl.EchoMsg(m_oRepo.ErrDescription)
                            Exit Function
                        Else '发现重复的了
                            tabs.SelectedIndex = 1
                            txtAlias.Focus()
                            ErrorControl.EchoMsg(ErrorControl.ErrMsg(25674, txtAlias.Text, m_oRt.Name))
                            Exit Function
                        End If
                    End If
                End If
            End If
        End If

        ' With fingerprint input on, the checks depend on the comparison source. Library mode needs
        ' both representative lists only when rboRep is chosen; template-table mode needs all three
        ' lists.
        If chkInputFinger.Checked AndAlso OptFpTmpSource0.Checked Then
            '0833 模板库比对
            If rboRep.Checked Then
                ' A Nothing ItemData is treated as no selection. In library mode both
                ' representative combos are checked only when rboRep is chosen, which is also the
                ' only case where CmdOk_Click stores their values.
                If cboRtfld.ItemData Is Nothing Then
                    '//请选择代表性字段所在的表
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(26594))
                    tabs.SelectedIndex = 2
                    cboRtfld.Focus()
                    Valid = False
                    Exit Function
                End If
                If cboFldMean.ItemData Is Nothing Then
                    '//请选择代表性字段
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(26610))
                    tabs.SelectedIndex = 2
                    cboFldMean.Focus()
                    Valid = False
                    Exit Function
                End If
            End If

        ElseIf chkInputFinger.Checked AndAlso OptFpTmpSource1.Checked Then
            '0843 模板表比对
            If CboFpTmpTable.ItemData Is Nothing Then
                '//请选择被比对的模板所在表
                ErrorControl.EchoMsg(ResourceControl.LoadResString(26626))
                tabs.SelectedIndex = 2
                CboFpTmpTable.Focus()
                Valid = False
                Exit Function
            End If

            ' In template-table mode the table, the fingerprint field and the return-information
            ' field must all be chosen.
            If CboFpTmpFld.ItemData Is Nothing Then
                '//请选择目标字段
                ErrorControl.EchoMsg(ResourceControl.LoadResString(26642))
                tabs.SelectedIndex = 2
                CboFpTmpFld.Focus()
                Valid = False
                Exit Function
            End If

            If CboShowFld.ItemData Is Nothing Then
                '//请选择返回信息
                ErrorControl.EchoMsg(ResourceControl.LoadResString(26658))
                tabs.SelectedIndex = 2
                CboShowFld.Focus()
                Valid = False
                Exit Function
            End If
        End If

        Valid = True
	End Function
	
    ''' <summary>
    ''' Any error raised here, including the one raised after a failed save, jumps to ErrHand.
    ''' ErrHand reports it and leaves the dialog open, so nothing is returned to the caller.
    ''' </summary>
    Private Sub CmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdOk.Click
        '=============================================================
        '功能：将用户填入的值保存到当前字段中，并保存字段信息
        '=============================================================

        On Error GoTo ErrHand

        If Not Valid() Then '检查数据的正确性
            Exit Sub
        End If

        Dim sLogMsg As String = ""
        Dim oSs As New ESRtFields
        Dim oRm As cESM

        Dim sOldTypeName As String
        Dim sNewTypeName As String

        With m_oRf

            ' Holds the field's current name, captured before .Name may be overwritten below.
            sOldTypeName = .Name

            '判断是否可以把字段改为带指纹标志，如果已经有了输入数据，那么提示并询问。
            If (chkInputFinger.Checked Or m_oDDs.Item(cboDataType.Text).BaseType = CESEnum_BaseType.Finger) And (.StdId > 0) Then
                '//将该字段改为可以输入指纹，将删除已有的指纹验证数据。如果要这样修改，则点“是” 
                If MsgBox(ResourceControl.LoadResString(26674), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, ResourceControl.LoadResString(14)) = MsgBoxResult.Yes Then
                    '//将删除该字段的指纹数据
                    If Not m_oRepo.RemoveStds(m_oRf) Then
                        ' No property of the field has been assigned yet at this point. A failed
                        ' removal, or answering No, exits with the field unchanged and the dialog
                        ' still open.
                        ErrorControl.EchoError(m_oRepo.ErrNumber, m_oRepo.ErrDescription, "", True, 0)
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If

            '记一下改名信息
            If sOldTypeName <> txtFldName.Text Then
                PubFunc.AppItemToList(m_oRt.Name + "26690" + sOldTypeName + "26696" + txtFldName.Text, sLogMsg, "26702", False)
                .Name = txtFldName.Text

                ' For linked-server tables only Name changes. SetForm disables the name box for
                ' such tables anyway.
                If Not m_oRt.InLinkServer Then .RealName = .Name

                m_bNameChanged = True
            End If

			'接下来应该进行类型名是否改变的判断
            If Not m_oRt.InLinkServer Then
                sNewTypeName = cboDataType.Text
                ' Base type, inner type and length are copied from the chosen domain only when the
                ' type name changes. A field whose type name is unchanged keeps its stored values.
                If .DataType <> sNewTypeName Then
                    .DataType = sNewTypeName
                    .BaseType = m_oDDs.Item(sNewTypeName).BaseType
                    .InnerType = m_oDDs.Item(sNewTypeName).InnerType
                    .L = m_oDDs.Item(sNewTypeName).DataLen
                End If
            End If

            ' Compared before DataRng is overwritten. With Option Compare Text, a difference only
            ' in case does not set the flag.
            m_bRngChanged = .DataRng <> txtDataRng.Text
            .DataRng = txtDataRng.Text

            .NotNull = chkNotNull.Checked
            .Locked = chkLocked.Checked

            .Hidden = chkHidden.Checked
            .IsFindFld = chkIsFindFld.Checked
            .NoClear = chkNoClear.Checked
            .IsMerge = chkIsMerge.Checked

            .FldSpecial = chkSpecial.Checked

            .Alias = PubFunc.ClearSpecChar(txtAlias.Text)
            .Prompt = txtPrompt.Text


            .InputFingerPrint = chkInputFinger.Checked
            If chkInputFinger.Checked Then
                ' 0 means library comparison and 1 means template-table comparison, matching the
                ' two option buttons read in SetForm.
                .FpTmpSource = IIf(OptFpTmpSource0.Checked, 0, 1)
                If OptFpTmpSource0.Checked Then
                    ' The success text is kept only when the content type's ItemData is 2, the
                    ' same value that enables txtSuccContent in
                    ' CboContentType_SelectedIndexChanged.
                    .RtnTypeOnFpMatched = cboContentType.ItemData
                    If cboContentType.ItemData = 2 Then
                        .RtnOnFpMatched = VB.Trim(txtSuccContent.Text)
                    Else
                        .RtnOnFpMatched = "" '对比成功时处理过程的返回值设为空
                    End If
                    .RtnOnFpMatchFail = VB.Trim(txtFailContent.Text)

                    ' Each radio button is tested in turn. If none is checked, the field keeps its
                    ' previous scope.
                    If rboLogin.Checked Then
                        .ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.ChkScopeFPHand 'rboLogin
                    End If
                    If rboAll.Checked Then
                        .ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.ChkScopeAll 'rboAll
                    End If
                    If rboDealWith.Checked Then
                        .ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.ChkScopeDealWith 'rboDealWith
                    End If
                    If rboRep.Checked Then
                        .ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.ChkScopeFldMean  'rboRep
                    End If
                    ' The representative table field and its meaning are stored only for the
                    ' field-meaning scope. Any other scope resets them to 0 and FldMeanRep.
                    If .ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.ChkScopeFldMean Then
                        .RtfIdForFpMatch = cboRtfld.ItemData
                        .FldMeanForFpMatch = cboFldMean.ItemData
                    Else
                        .RtfIdForFpMatch = 0
                        .FldMeanForFpMatch = CESEnum_FldMeanForFpMatch.FldMeanRep
                    End If
                ElseIf OptFpTmpSource1.Checked Then
                    ' Saving in one mode leaves the other mode's stored values as they were. Only
                    ' turning fingerprint input off, in the Else branch, resets both sets.
                    .FpTmpTable = CboFpTmpTable.ItemData
                    .FpTmpFldId = CboFpTmpFld.ItemData
                    .ShowFld = CboShowFld.ItemData
                    ' ItemData 0 selects the extra entry that CboFpTmpTable_SelectedIndexChanged
                    ' adds last, under the Id "0".
                    If CboShowFld.ItemData = 0 Then
                        .RtnOnFpMatched = VB.Trim(txtSuccShowContent.Text)
                    Else
                        .RtnOnFpMatched = "" '对比成功时处理过程的返回值设为空
                    End If
                    .RtnOnFpMatchFail = VB.Trim(txtFailShowContent.Text)
                End If
            Else
                ' With fingerprint input off, every fingerprint setting is reset to its default,
                ' so no settings are kept for a later re-enable.
                .RtnTypeOnFpMatched = CESEnum_RtnTypeOnFpMatched.None
                .RtnOnFpMatched = ""
                .RtnOnFpMatchFail = ""
                .ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.ChkScopeFPHand  'rboLogin
                .RtfIdForFpMatch = 0
                .FldMeanForFpMatch = CESEnum_FldMeanForFpMatch.FldMeanRep
                .FpTmpSource = 0
                .FpTmpTable = 0
                .FpTmpFldId = 0
                .ShowFld = 0
            End If
        End With
        '将改变后的字段信息保存
        oRm = New cESM
        ' A fresh connection is opened for each save. SaveTabFld receives the whole table
        ' collection together with the edited field.
        oRm.Connect(g_newConnState, "", "")

        If Not oRm.SaveTabFld(m_oTabs, m_oRf) Then
            ' A failed save is turned into a raised error so it reaches ErrHand.
            Err.Raise(oRm.ErrNumber, , oRm.ErrDescription)
        End If
        oRm = Nothing

        ' DialogResult is set to OK only after a successful save, so ShowAndReturn hands the field
        ' back only once it has been saved.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()


        Exit Sub
ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, "26708", True, 0)

    End Sub
	
	''' <summary>
	''' Order matters. The domains must be loaded before InitCboDataType, and the combos filled
	''' before SetForm assigns their ItemData. Any error disables OK, so a partly loaded form cannot
	''' save.
	''' </summary>
	Private Sub frmDgn_FldProp_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        On Error GoTo ErrHand

        If g_oHome.UseFingerPrint Then
            chkInputFinger.Visible = True
        Else
            chkInputFinger.Visible = False
        End If

        ' The caption is built around m_oRf.Name, so a missing field fails here and lands in
        ' ErrHand.
        Me.Text = ResourceControl.LoadResString(26720) + "26736" + m_oRf.Name + "26744"  '//字段属性------  "

        m_oRepo.Connect(g_newConnState, "", "")

        m_oDDs = SimpleQry.GetDataDomains()

        '确定亮哪个选项卡
        tabs.SelectedIndex = m_iFocusTab
		
		' Setting the data type's SelectedIndex fires CboDataType_SelectedIndexChanged before
		' SetForm runs. That handler may change the Hidden, Locked, NoClear and Special boxes;
		' SetForm then overwrites their checked state from the field, but leaves their enabled
		' state as the handler set it.
		InitCboDataType()
        InitCboContentType()
        InitCboRtFld()
        InitcboFldMean()
        ' Raises an error when the repository returns Nothing, which sends Load to ErrHand.
        InitCboFptmpTable()
        '从传入的数据域对象分配显示值
        SetForm()

        '重新设置控件大小
        '2集成表的表名行看不到
        If m_oRt.Style = CESEnum_TabStyle.ChildTable Then
            ' This runs after SetForm, so for child tables the loaded IsMerge value is replaced
            ' with False. That False is what gets saved.
            chkIsMerge.Checked = False
            chkIsMerge.Visible = False
        End If

        If g_oHome.UseFingerPrint Then
            If Not chkIsMerge.Visible Then
                ' The fingerprint checkbox moves into the hidden merge checkbox's position.
                chkInputFinger.Top = chkIsMerge.Top
            End If
        Else
            chkInputFinger.Visible = False
        End If

        ' Unchecking here fires ChkInputFinger_CheckedChanged. If it was checked, that handler
        ' removes the fingerprint tab page and re-enables Locked, NoClear and Special.
        If g_newConnState.loginInfo.feature <= 0 Then
            chkInputFinger.Checked = False
            chkInputFinger.Visible = False
        End If
        Exit Sub
ErrHand:
        cmdOk.Enabled = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)

	End Sub
	
    ''' <summary>
    ''' bFound False means the data type may not be changed, and the combo is then disabled. It
    ''' becomes False for linked-server tables and when the field's current domain is an identity
    ''' domain.
    ''' </summary>
    Private Sub InitCboDataType()
        Dim bFound As Boolean = True, iDDcnt As Integer, iCurI As Integer, iFingerIdx As Integer = -1
        '将数据域集合显示在列表框中
        If m_oRt.InLinkServer Then
            '如果是外链表的表名行，只显示“表名”
            cboDataType.AddItem(m_oRf.InnerType, m_oRf.DataType, True)
            cboDataType.SelectedIndex = 0
            bFound = False
        Else
            For iDDcnt = 1 To m_oDDs.Count
                With m_oDDs.Item(iDDcnt - 1)
                    ' The loop runs from 1, but the collection is read at iDDcnt - 1, so item
                    ' indexes match the combo positions. If no domain name matches the field's
                    ' type, iCurI stays 0 and the first domain is selected.
                    cboDataType.Items.Add(New Ocx11.CboItem(.Name, .Id))
                    If .Name = m_oRf.DataType Then
                        iCurI = iDDcnt - 1
                        If .IsIdentity Then
                            bFound = False
                        End If
                    Else
                        If .IsIdentity Then
                            ' Only the last identity domain that is not the field's own type is
                            ' remembered, so at most one entry is removed below.
                            iFingerIdx = iDDcnt - 1
                        End If
                    End If
                End With
            Next iDDcnt

            '选中field里的对象
            cboDataType.SelectedIndex = iCurI
        End If

        If Not bFound Then
            '禁止修改字段数据类型 ，暂定为：禁用数据类型选择的组件
            cboDataType.Enabled = False
        ElseIf iFingerIdx >= 0 Then
            cboDataType.Items.RemoveAt(iFingerIdx)
        End If
    End Sub
    Private Sub SetForm()
        '从传入的数据域对象分配显示值
        '======================================================================
        With m_oRf
            '显示基本属性值
            txtDtName.Text = m_oRt.Name '所属表
            ' Renaming is possible only for tables that are not on a linked server.
            txtFldName.Enabled = Not m_oRt.InLinkServer
            txtFldName.Text = .Name '名称
            txtDataRng.Text = .DataRng
            txtSheetName.Text = m_oRt.SheetName '所在的工作表

            chkNotNull.Checked = .NotNull
            chkLocked.Checked = .Locked

            chkHidden.Checked = .Hidden
            chkIsFindFld.Checked = .IsFindFld
            chkNoClear.Checked = .NoClear
            chkIsMerge.Checked = .IsMerge
            chkSpecial.Checked = .FldSpecial

            '附加属性页的值
            txtAlias.Text = .Alias '标题
            txtPrompt.Text = .Prompt '提示

            ' Captured before the Else branch below can remove it, so it can be inserted again
            ' later.
            m_oTabPage = tabs.TabPages(2)
            ' Fingerprint settings are loaded only when both the field flag and the global
            ' fingerprint switch are on. Checking the box fires ChkInputFinger_CheckedChanged,
            ' which clears Locked, NoClear and Special again after they were just loaded from the
            ' field.
            If IIf(m_oRf.InputFingerPrint And g_oHome.UseFingerPrint, 1, 0) Then
                chkInputFinger.Checked = True
                '指派指纹设置属性值
                If .FpTmpSource = 0 Then
                    OptFpTmpSource0.Checked = True
                    ' These ItemData assignments rely on the combos having been filled earlier in
                    ' Load.
                    cboContentType.ItemData = .RtnTypeOnFpMatched
                    txtSuccContent.Text = .RtnOnFpMatched
                    txtFailContent.Text = .RtnOnFpMatchFail

                    Select Case .ScopeOfFpMatch
                        Case CESEnum_ScopeOfFpMatch.ChkScopeFPHand
                            rboLogin.Checked = True
                        Case CESEnum_ScopeOfFpMatch.ChkScopeAll
                            rboAll.Checked = True
                        Case CESEnum_ScopeOfFpMatch.ChkScopeDealWith
                            rboDealWith.Checked = True
                        Case CESEnum_ScopeOfFpMatch.ChkScopeFldMean
                            rboRep.Checked = True
                    End Select
                    If .ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.ChkScopeFldMean Then
                        cboRtfld.ItemData = .RtfIdForFpMatch
                        cboFldMean.ItemData = .FldMeanForFpMatch
                    End If
                ElseIf .FpTmpSource = 1 Then
                    OptFpTmpSource1.Checked = True
                    ' The two assignments that follow need CboFpTmpFld and CboShowFld to already
                    ' hold the selected table's fields, which CboFpTmpTable_SelectedIndexChanged
                    ' loads.
                    CboFpTmpTable.ItemData = .FpTmpTable
                    CboFpTmpFld.ItemData = .FpTmpFldId
                    CboShowFld.ItemData = .ShowFld
                    txtSuccShowContent.Text = .RtnOnFpMatched
                    txtFailShowContent.Text = .RtnOnFpMatchFail
                End If
            Else
                chkInputFinger.Checked = False
                ' When the field has no fingerprint input, the page is removed. It returns from
                ' m_oTabPage if the box is checked later.
                tabs.TabPages.Remove(tabs.TabPages(2))
            End If
        End With
        '========================================================================
    End Sub
	
    Private Sub InitCboContentType()
        With cboContentType
            .AddItem(CStr(CESEnum_RtnTypeOnFpMatched.None), ResourceControl.LoadResString(26756), True)
            .AddItem(CStr(CESEnum_RtnTypeOnFpMatched.IDKey), ResourceControl.LoadResString(26778), True)
            .AddItem(CStr(CESEnum_RtnTypeOnFpMatched.Content), ResourceControl.LoadResString(26800), True)
            ' Starts on the entry with data 0, the first one added.
            .ItemData = 0
        End With
    End Sub
    Private Sub InitcboFldMean()
        With cboFldMean
            ' Five field meanings are listed with no default selection. Valid rejects a save in
            ' representative scope until one is chosen.
            .AddItem(CStr(CESEnum_FldMeanForFpMatch.FldMeanRep), ResourceControl.LoadResString(26822), True)
            .AddItem(CStr(CESEnum_FldMeanForFpMatch.FldMeanCol), ResourceControl.LoadResString(26844), True)
            .AddItem(CStr(CESEnum_FldMeanForFpMatch.FldMeanSeq), ResourceControl.LoadResString(26866), True)
            .AddItem(CStr(CESEnum_FldMeanForFpMatch.FldMeanPage), ResourceControl.LoadResString(26888), True)
            .AddItem(CStr(CESEnum_FldMeanForFpMatch.FldMeanLength), ResourceControl.LoadResString(26910), True)
        End With
    End Sub
    Private Sub InitCboRtFld()

		Dim [oR] As ESRtTable '遍历用的表
		Dim iDDcnt As Integer '遍历用的表下标
        Dim iFldcnt As Integer '遍历流程表的所有字段
		
        ' Scans every field of every table in m_oTabs. Only fields with the text base type are
        ' offered, with the field Id as item data, so RtfIdForFpMatch stores a field Id.
        For iDDcnt = 0 To m_oTabs.Count - 1
            [oR] = m_oTabs.Item(iDDcnt)
            With [oR]
                For iFldcnt = 0 To .Fields.Count - 1
                    '只有选择字段能做代表性字段
                    If .Fields.Item(iFldcnt).BaseType = CESEnum_BaseType.text Then
                        cboRtfld.AddItem(.Fields.Item(iFldcnt).Id, [oR].Name + "26926" + .Fields.Item(iFldcnt).Name, True)
                    End If
                Next iFldcnt
            End With
        Next iDDcnt
	End Sub
	
	Private Sub CboContentType_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboContentType.SelectedIndexChanged
        ' Uses the same ItemData value 2 that decides, when saving, whether the success text is
        ' kept.
        If cboContentType.ItemData = 2 Then
            '返回成功信息
            txtSuccContent.Enabled = True
        Else
            txtSuccContent.Enabled = False
        End If
	End Sub
	
	Private Sub ChkInputFinger_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkInputFinger.CheckedChanged
		
		' With fingerprint input on, Locked, NoClear and Special are cleared and locked. The page
		' count check stops the page from being inserted twice.
		If chkInputFinger.Checked = True Then
			chkLocked.Checked = False
			chkLocked.Enabled = False
            chkNoClear.Checked = False
            chkNoClear.Enabled = False
            chkSpecial.Checked = False
            chkSpecial.Enabled = False
            If tabs.TabPages.Count < 3 Then
                tabs.TabPages.Insert(2, m_oTabPage)
            End If
        Else
			' Turning fingerprint input off re-enables the three boxes. Locked is cleared again,
			' while NoClear and Special stay unchecked until the user changes them.
			chkLocked.Checked = False
			chkLocked.Enabled = True
            chkNoClear.Enabled = True
            chkSpecial.Enabled = True
            If tabs.TabPages.Count = 3 Then
                tabs.TabPages.Remove(tabs.TabPages(2))
            End If
		End If
    End Sub

    Private Sub RboRep_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles rboRep.CheckedChanged

        ' The representative combos are usable only in the field-meaning scope, the only scope in
        ' which Valid checks them.
        If rboRep.Checked Then
            cboRtfld.Enabled = True
            cboFldMean.Enabled = True

        Else
            cboRtfld.Enabled = False
            cboFldMean.Enabled = False

        End If
    End Sub
	
    ''' <summary>
    ''' Looks the domain up by the displayed text and does nothing unless fingerprint use is enabled
    ''' globally. A text domain that is not a URL offers the fingerprint checkbox. A fingerprint
    ''' domain hides that checkbox, clears and locks the restrictive flags and forces Hidden on. Any
    ''' other domain re-enables the flags.
    ''' </summary>
    Private Sub CboDataType_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboDataType.SelectedIndexChanged
        '================================================================
        '功能：根据数据类型是指纹来确定是否显示指纹标志 
        With m_oDDs.Item(cboDataType.Text)
            If g_oHome.UseFingerPrint Then
                If .BaseType = CESEnum_BaseType.text And Not .IsUrl Then
                    chkInputFinger.Visible = True
                    chkHidden.Checked = False
                    chkHidden.Enabled = True

                Else
                    chkInputFinger.Visible = False
                    chkInputFinger.Checked = False
                    If .BaseType = CESEnum_BaseType.Finger Then
                        chkLocked.Checked = False
                        chkLocked.Enabled = False
                        chkNoClear.Checked = False
                        chkNoClear.Enabled = False
                        chkSpecial.Checked = False
                        chkSpecial.Enabled = False
                        chkHidden.Checked = True
                        chkHidden.Enabled = False
                    Else
                        chkLocked.Checked = False
                        chkLocked.Enabled = True
                        chkNoClear.Enabled = True
                        chkSpecial.Enabled = True

                        chkHidden.Checked = False
                        chkHidden.Enabled = True
                    End If
                End If
            End If
        End With
    End Sub
	
    Private Sub InitCboFptmpTable()
		'==========================================================
        '功能：初始化指纹设置中模板表比对的表名下拉列表
		'==========================================================
		
        Dim i As Integer
		Dim oDBTables As ESDBTables
		Dim oDBTable As ESDBTable
        Dim oDBTableRepo As ESDBTableRepo

		oDBTables = New ESDBTables
        oDBTableRepo = New ESDBTableRepo

        oDBTableRepo.Connect(g_newConnState, "", "")

        oDBTables = oDBTableRepo.GetHaveFpTmpTables
        ' Nothing means the query failed, and the error is raised to Load's handler. An empty
        ' result leaves the combo empty, so template-table mode cannot pass Valid.
        If oDBTables Is Nothing Then
            Err.Raise(oDBTableRepo.ErrNumber, , oDBTableRepo.ErrDescription)
        ElseIf oDBTables.Count <= 0 Then
            Exit Sub
        End If

		For i = 0 To oDBTables.Count - 1
            oDBTable = oDBTables.Item(i)
            ' The table Id is used as item data, and CmdOk_Click saves it as FpTmpTable.
            CboFpTmpTable.AddItem(oDBTable.Id, oDBTable.Name, True)
        Next i
	End Sub
	
	Private Sub OptFpTmpSource0_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OptFpTmpSource0.CheckedChanged
		'==================================================================
        '功能：模板库比对选项被选择
		'如果模板库比对被选中，则将找模板表相关的设置框隐藏，改为显示模板库相关的设置窗体
		'如果没有，则反之
		'==================================================================
		
		If OptFpTmpSource0.Checked = True Then
            FramFldTmp.Visible = False
            GroupBox1.Visible = True
            GroupBox2.Visible = True
        End If
	End Sub
	
	Private Sub OptFpTmpSource1_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OptFpTmpSource1.CheckedChanged
		'==================================================================
        '功能：模板表比对被选择时，显示找模板表相关的设置框，隐藏通过模板库比对相关的设置框
		'==================================================================
		
		If OptFpTmpSource1.Checked = True Then
            FramFldTmp.Visible = True
            GroupBox1.Visible = False
            GroupBox2.Visible = False
        End If
	End Sub
	
	Private Sub CboFpTmpTable_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CboFpTmpTable.SelectedIndexChanged
		'==================================================================
		'选中一个流程表后，去掉所有的内容，重新装载为选中表的内容
		'==================================================================
		
		Dim i As Integer
		Dim oDBFields As ESDBFields
		Dim oDBField As ESDBField
		
		oDBFields = New ESDBFields
		
		' Both dependent combos are emptied first, so no fields from a previously chosen table
		' remain.
		CboFpTmpFld.Clear()
        CboShowFld.Clear()
		oDBFields = SimpleQry.GetSimpleFlds(CboFpTmpTable.ItemData)
        
        ' A table with no fields returns before the extra "0" entry is added, which leaves
        ' CboShowFld empty.
        If oDBFields.Count <= 0 Then
            Exit Sub
        End If

		For i = 0 To oDBFields.Count - 1
			oDBField = oDBFields.Item(i)
            ' Fingerprint fields become comparison targets. Every other field becomes a choice for
            ' the information returned on a match.
            If oDBField.BaseType = CESEnum_BaseType.Finger Then
                '如果字段数据类型是指纹，则将其放入‘目标字段’框中
                CboFpTmpFld.AddItem(oDBField.Id, oDBField.Name, True)
            Else
                '否则，将其放入指纹比对成功、失败信息的下拉框中
                CboShowFld.AddItem(oDBField.Id, oDBField.Name, True)
            End If
        Next i
		CboShowFld.AddItem("0", ResourceControl.LoadResString(26938), True)
		
	End Sub
	
	Private Sub CboShowFld_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CboShowFld.SelectedIndexChanged
		'==================================================================
        '功能：如果指定了某字段中的值为指纹对比成功时返回的信息，则激活使用该字段值作为成功返回信息的输入框
		'==================================================================
		
        If CboShowFld.ItemData = "26954" Then
            txtSuccShowContent.Enabled = True
        Else
            txtSuccShowContent.Enabled = False
        End If

	End Sub
End Class
