' Edits and validates a workflow task in a tabbed dialog. On load the form connects its
' repository, sets up the controls and loads a system-variable list. For an existing task it then
' fills the tabs from m_oWfTask through Edit and its helpers, picking the helpers by task type.
' ValidInput checks the three tabs in order and stops at the first bad entry: it shows a message,
' switches to that tab and focuses the control. Cancel closes the dialog with a Cancel result, and
' the prompt button inserts a chosen variable into the save-prompt text at the caret.
Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ESCore.StringExtension
Imports ESCore
Partial Friend Class frmDgn_wfTask
	Inherits BaseDialogForm
	
	
	''' <summary>
	''' Each check follows the same pattern: show a message, select the tab that holds the control,
	''' focus the control, return False and exit. So only the first failing check is reported. True
	''' is returned only when every check that applies to the chosen task type passes.
	''' </summary>
	Private Function ValidInput() As Boolean
		Dim dlType As CESEnum_wfdlType
		Dim bIsAuth As Boolean
		Dim bHaveSel As Boolean
		
		'全局验证
		If PubFunc.ClearSpecChar(txtTaskName.Text) = "" Then
			' An empty name is tested after ClearSpecChar, so a name made only of characters that
			' ClearSpecChar removes is rejected here as blank.
			ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142494)), True, ResourceControl.LoadResString(eZ4PBJm4t(142510)))
			SSTab1.SelectedTab = P0
			txtTaskName.Focus()
			ValidInput = False
			Exit Function
		End If
		
		'栏目1
		'任务名
		If PubFunc.HasSpecialChar(txtTaskName.Text) Then
			ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142520), eZ4PBJm4t(142536)), True, ResourceControl.LoadResString(eZ4PBJm4t(142568)))
			SSTab1.SelectedTab = P0
			txtTaskName.Focus()
			ValidInput = False
			Exit Function
		End If
		
		Dim sTiltleExists As String
		' The list of existing task names and the cleaned new name are each wrapped in fixed
		' pieces before the substring search, so the name is matched as a whole entry. Because of
		' Option Compare Text, InStr ignores case here.
		sTiltleExists = eZ4PBJm4t(142578) + m_sTasksExists + eZ4PBJm4t(142584)
		If InStr(1, sTiltleExists, eZ4PBJm4t(142590) + PubFunc.ClearSpecChar(txtTaskName.Text) + eZ4PBJm4t(142596)) > 0 Then
			ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142602)), True, ResourceControl.LoadResString(eZ4PBJm4t(142618)))
			SSTab1.SelectedTab = P0
			txtTaskName.Focus()
			ValidInput = False
			Exit Function
		End If
		
		' These checks use the type currently chosen in the combo, not the type stored on
		' m_oWfTask.
		If cboTaskType.ItemData = CESEnum_wfTaskType.PROC Then
			If string.IsNullOrEmpty(txtTransProc.Text.Trim) Then
				ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142628)), True, ResourceControl.LoadResString(eZ4PBJm4t(142644)))
				SSTab1.SelectedTab = P0
				btnSelectProc.Focus()
				ValidInput = False
				Exit Function
			End If
			' A missing ItemData or one of zero or below counts as no target task chosen. This is
			' stricter than the actor, field and unit combos later, which accept zero.
			If IsNothing(cboTransTask.ItemData) or cboTransTask.ItemData <= 0 Then
				ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142654)), True, ResourceControl.LoadResString(eZ4PBJm4t(142670)))
				SSTab1.SelectedTab = P0
				cboTransTask.Focus()
				ValidInput = False
				Exit Function
			End If
		End If
		'##栏目1
		
		Dim iCount As Integer
		'栏目2
		If cboTaskType.ItemData <> CESEnum_wfTaskType.AUTO_TASK Then
			iCount = 0
			If cboAuthType.ItemData <> CESEnum_wfAuthType.ALL_FREE Then
				'授权
				For i As Integer = 0 To 3
					' Maps the loop index to the four auth checkboxes. From here on, index 0 means
					' roles, 1 means actor type, 2 means field and meaning, and 3 means users.
					Select Case i
						Case 0
							bIsAuth = _chkAuthType_0.Checked
						Case 1
							bIsAuth = _chkAuthType_1.Checked
						Case 2
							bIsAuth = _chkAuthType_2.Checked
						Case 3
							bIsAuth = _chkAuthType_3.Checked
					End Select
					'如果当前授权项目被选中
					If bIsAuth = True Then
						' Counts the checked auth kinds so that the check after the loop can
						' require at least one.
						iCount += 1
						If i = 0 Then
							If Trim(txtRoleNames.Text) = "" Then
								ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142680)), True, ResourceControl.LoadResString(eZ4PBJm4t(142696)))
								SSTab1.SelectedTab = P1
								cmdSelectJob.Focus()
								ValidInput = False
								Exit Function
							End If
						End If
						If i = 1 And (IsNothing(cboActorType.ItemData) Or cboActorType.ItemData < 0) Then
							ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142706)), True, ResourceControl.LoadResString(eZ4PBJm4t(142722)))
							SSTab1.SelectedTab = P1
							cboActorType.Focus()
							ValidInput = False
							Exit Function
							
						End If
						If i = 2 Then
							' A non-empty txtFlds is enough for the field. If it is empty, a field
							' must be chosen in cboFlds. A meaning in CboMean is required in both
							' cases.
							If txtFlds.Text = "" Then
								If IsNothing(cboFlds.ItemData) Or cboFlds.ItemData < 0 Then
									ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142732)), True, ResourceControl.LoadResString(eZ4PBJm4t(142748)))
									SSTab1.SelectedTab = P1
									cboFlds.Focus()
									ValidInput = False
									Exit Function
									
								End If
							End If
							
							If IsNothing(CboMean.ItemData) Or CboMean.ItemData < 0 Then
								ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142758)), True, ResourceControl.LoadResString(eZ4PBJm4t(142774)))
								SSTab1.SelectedTab = P1
								CboMean.Focus()
								ValidInput = False
								Exit Function
							End If
						End If
						If i = 3 Then
							If String.IsNullOrEmpty(txtUserName.Text.Trim) Then
								ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142784), eZ4PBJm4t(142800)), True, ResourceControl.LoadResString(eZ4PBJm4t(142824)))
								SSTab1.SelectedTab = P1
								btnSelectUser.Focus()
								ValidInput = False
								Exit Function
							End If
						End If
					End If
				Next i
				' None of the four auth kinds was checked, and the auth type is not ALL_FREE.
				If iCount = 0 Then
					ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142834)), True, ResourceControl.LoadResString(eZ4PBJm4t(142850)))
					SSTab1.SelectedTab = P1
					ValidInput = False
					Exit Function
				End If
				
			End If
		End If
		
		'截止时间
		If cboTaskType.ItemData <> CESEnum_wfTaskType.PROC Then
			'获取截止事件类型
			If _optDlType_0.Checked Then
				' If no option button is checked, dlType keeps the default value of its type.
				dlType = CESEnum_wfdlType.NONE_DEAD_LINE
			ElseIf _optDlType_1.Checked Then 
				dlType = CESEnum_wfdlType.DEAD_DURATION
			ElseIf _optDlType_2.Checked Then 
				dlType = CESEnum_wfdlType.DEAD_DAY_TIME
			ElseIf _optDlType_3.Checked Then 
				dlType = CESEnum_wfdlType.DEAD_EVENTS
			End If
			
			Select Case dlType
				Case CESEnum_wfdlType.DEAD_DURATION
					If PubFunc.ClearSpecChar(_txtDlNum_0.Text) = "" Then
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142860)), True, ResourceControl.LoadResString(eZ4PBJm4t(142876)))
						SSTab1.SelectedTab = P2
						_txtDlNum_0.Focus()
						ValidInput = False
						Exit Function
					End If
					' IsNumeric accepts decimals, and CInt then rounds them. "0.4" becomes 0 and
					' is rejected below, while "1.5" becomes 2 and passes.
					If IsNumeric(PubFunc.ClearSpecChar(_txtDlNum_0.Text)) = False Then
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142886)), True, ResourceControl.LoadResString(eZ4PBJm4t(142900)))
						SSTab1.SelectedTab = P2
						_txtDlNum_0.Focus()
						ValidInput = False
						Exit Function
					ElseIf CInt(PubFunc.ClearSpecChar(_txtDlNum_0.Text)) <= 0
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142910)), True, ResourceControl.LoadResString(eZ4PBJm4t(142926)))
						SSTab1.SelectedTab = P2
						_txtDlNum_0.Focus()
						ValidInput = False
						Exit Function
					End If
					If (IsNothing(_cboDlUnit_0.ItemData) Or _cboDlUnit_0.ItemData < 0) Then
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142936)), True, ResourceControl.LoadResString(eZ4PBJm4t(142952)))
						SSTab1.SelectedTab = P2
						_cboDlUnit_0.Focus()
						ValidInput = False
						Exit Function
					End If
					
				Case CESEnum_wfdlType.DEAD_DAY_TIME
					Dim tmDay As DateTime
					Dim tmTime As Date
					tmDay = dtDlDay.Value
					' TimeSerial gives only the time of day, so its OA value is a day fraction;
					' for example, 12:00 gives 0.5. Adding that to the day's OA value gives the
					' deadline moment, which must be strictly later than Now.
					tmTime = TimeSerial(Hour(dtDlTime.Value), Minute(dtDlTime.Value), Second(dtDlTime.Value))
					
					If DateTime.FromOADate(tmDay.ToOADate() + tmTime.ToOADate()) <= Now Then
						
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142962)), True, ResourceControl.LoadResString(eZ4PBJm4t(142978)))
						SSTab1.SelectedTab = P2
						dtDlDay.Focus()
						ValidInput = False
						Exit Function
					End If
				Case CESEnum_wfdlType.DEAD_EVENTS
					If PubFunc.ClearSpecChar(_txtDlNum_1.Text) = "" Then
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(142988)), True, ResourceControl.LoadResString(eZ4PBJm4t(143004)))
						SSTab1.SelectedTab = P2
						_txtDlNum_1.Focus()
						ValidInput = False
						Exit Function
					End If
					If IsNumeric(PubFunc.ClearSpecChar(_txtDlNum_1.Text)) = False Then
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143014)), True, ResourceControl.LoadResString(eZ4PBJm4t(143030)))
						SSTab1.SelectedTab = P2
						_txtDlNum_1.Focus()
						ValidInput = False
						Exit Function
					ElseIf CInt(PubFunc.ClearSpecChar(_txtDlNum_1.Text)) <= 0
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143040)), True, ResourceControl.LoadResString(eZ4PBJm4t(143056)))
						SSTab1.SelectedTab = P2
						_txtDlNum_1.Focus()
						ValidInput = False
						Exit Function
					End If
					If (IsNothing(_cboDlUnit_1.ItemData) Or _cboDlUnit_1.ItemData < 0) Then
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143066)), True, ResourceControl.LoadResString(eZ4PBJm4t(143082)))
						SSTab1.SelectedTab = P2
						_cboDlUnit_1.Focus()
						ValidInput = False
						Exit Function
					Else
						' For a DEAD_EVENTS deadline, the DAY unit also needs a day in cboDlDay
						' and the Weeks unit needs a weekday in cboDlWk. Other units need nothing
						' further.
						Select Case _cboDlUnit_1.ItemData
							Case CESEnum_wftimeUnit.DAY
								If (IsNothing(cboDlDay.ItemData) Or cboDlDay.ItemData < 0) Then
									ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143092)), True, ResourceControl.LoadResString(eZ4PBJm4t(143108)))
									SSTab1.SelectedTab = P2
									cboDlDay.Focus()
									ValidInput = False
									Exit Function
								End If
							Case CESEnum_wftimeUnit.Weeks
								If (IsNothing(cboDlWk.ItemData) Or cboDlWk.ItemData < 0) Then
									ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143118)), True, ResourceControl.LoadResString(eZ4PBJm4t(143134)))
									SSTab1.SelectedTab = P2
									cboDlWk.Focus()
									ValidInput = False
									Exit Function
								End If
						End Select
					End If
			End Select
			
			' Reminder fields are checked only when reminders are on. The second reminder row is
			' checked only when _optRemind_1 is selected.
			If chkRemind.Checked Then
				If PubFunc.ClearSpecChar(_txtRemind_0.Text) = "" Then
					ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143144)), True, ResourceControl.LoadResString(eZ4PBJm4t(143160)))
					SSTab1.SelectedTab = P2
					_txtRemind_0.Focus()
					ValidInput = False
					Exit Function
				End If
				If IsNumeric(PubFunc.ClearSpecChar(_txtRemind_0.Text)) = False Then
					ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143170)), True, ResourceControl.LoadResString(eZ4PBJm4t(143186)))
					SSTab1.SelectedTab = P2
					_txtRemind_0.Focus()
					ValidInput = False
					Exit Function
				ElseIf CInt(PubFunc.ClearSpecChar(_txtRemind_0.Text)) <= 0
					ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143196)), True, ResourceControl.LoadResString(eZ4PBJm4t(143212)))
					SSTab1.SelectedTab = P2
					_txtRemind_0.Focus()
					ValidInput = False
					Exit Function
				End If
				If (IsNothing(_cboRemind_0.ItemData) Or _cboRemind_0.ItemData < 0) Then
					ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143222)), True, ResourceControl.LoadResString(eZ4PBJm4t(143238)))
					SSTab1.SelectedTab = P2
					_cboRemind_0.Focus()
					ValidInput = False
					Exit Function
				End If
				
				If _optRemind_1.Checked Then
					If PubFunc.ClearSpecChar(_txtRemind_1.Text) = "" Then
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143248)), True, ResourceControl.LoadResString(eZ4PBJm4t(143264)))
						SSTab1.SelectedTab = P2
						_txtRemind_1.Focus()
						ValidInput = False
						Exit Function
					End If
					If IsNumeric(PubFunc.ClearSpecChar(_txtRemind_1.Text)) = False Then
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143274)), True, ResourceControl.LoadResString(eZ4PBJm4t(143290)))
						SSTab1.SelectedTab = P2
						_txtRemind_1.Focus()
						ValidInput = False
						Exit Function
					ElseIf CInt(PubFunc.ClearSpecChar(_txtRemind_1.Text)) <= 0
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143300)), True, ResourceControl.LoadResString(eZ4PBJm4t(143316)))
						SSTab1.SelectedTab = P2
						_txtRemind_1.Focus()
						ValidInput = False
						Exit Function
					End If
					If (IsNothing(_cboRemind_1.ItemData) Or _cboRemind_1.ItemData < 0) Then
						ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143326)), True, ResourceControl.LoadResString(eZ4PBJm4t(143342)))
						SSTab1.SelectedTab = P2
						_cboRemind_1.Focus()
						ValidInput = False
						Exit Function
					End If
				End If
			End If
		End If
		'##栏目2
		
		'栏目3
		If m_oWfTask.TType = CESEnum_wfTaskType.PROC Then
			' A PROC task needs at least one grdTrans row whose column 1 is neither empty nor the
			' fixed placeholder value. The type tested here comes from m_oWfTask.TType, not from
			' the combo.
			bHaveSel = False
			For i As Integer = 0 To grdTrans.RowCount - 1
				If grdTrans.Text(i, 1) <> eZ4PBJm4t(143352) And grdTrans.Text(i, 1) <> "" Then
					bHaveSel = True
				End If
			Next i
			If Not bHaveSel Then
				ErrorControl.EchoMsg(ResourceControl.LoadResString(eZ4PBJm4t(143358), eZ4PBJm4t(143374)), True, ResourceControl.LoadResString(eZ4PBJm4t(143396)))
				ValidInput = False
				Exit Function
			End If
		End If
		'##栏目3
		
		ValidInput = True
	End Function
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		' The result is set before closing, so a caller that showed the form modally gets Cancel.
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
		
		Me.Close()
	End Sub
	
	Private Sub cmdSelPrompt_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelPrompt.Click
		Dim frmSysVar As New frmDgn_SelSysVar
		Dim iPos As Integer
		Dim sVarText As String
		
		sVarText = ""
		' If sVarText is empty after the dialog, the prompt text is left as it was.
		frmSysVar.ShowAndReturn(sVarText)
		If sVarText = "" Then Return
		
		iPos = txtSavePrompt.SelectionStart
		' Splits the text at the caret and puts the variable between the two parts; Mid is
		' 1-based, hence the +1. For example, the text "abc" with the caret at 1 and the variable
		' "X" gives "a" & "X" & "bc" = "aXbc".
		txtSavePrompt.Text = Strings.Left(txtSavePrompt.Text, iPos) & sVarText & Mid(txtSavePrompt.Text, iPos + 1)
		
		frmSysVar = Nothing
	End Sub
	
	Private Sub frmDgn_wfTask_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		' Reconnects the repository with the global connection state each time this runs.
		m_oRepo.Connect(gModule.g_newConnState, "", "")
	End Sub
	
	Private Sub frmDgn_wfTask_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		Dim sVar As String
		
		' Any error below goes to the handler, which reports it and leaves through ExitProc. Steps
		' after the failing one, such as InitNotices, are then skipped.
		On Error GoTo ErrHandler
		
		m_oRepo.Connect(gModule.g_newConnState, "", "")
		
		' InitLoad runs before Edit so that the controls Edit fills are already set up.
		InitLoad()
		
		sVar = ResourceControl.LoadResString(eZ4PBJm4t(143406))
		
		' m_arrSysVar holds the resource string split on a fixed separator.
		m_arrSysVar = Split(sVar, eZ4PBJm4t(143422))
		'编辑
		If Not m_bNew Then
			Edit()
		Else
			txtTaskName.Text = m_oWfTask.TName
		End If
		'初始化通知
		InitNotices()
		
		SSTab1.SelectedIndex = 0
		
		' panelMessage2 starts enabled only when chkRemind is checked after loading.
		If chkRemind.Checked = True
			panelMessage2.enabled = true
		else
			panelMessage2.enabled = false
		End If
		
ExitProc: 
		Return
ErrHandler: 
		ErrorControl.EchoError(Err.Number, Err.Description, "", True, 0)
		Resume ExitProc
		
	End Sub
	
	''' <summary>
	''' EditGeneral always runs. PROC tasks also load authorization, process and data-transfer
	''' details. Other tasks load the deadline, and only Physical tasks also load authorization. The
	''' choice uses m_iTaskType.
	''' </summary>
	Private Sub Edit()
		'编辑基本信息
		EditGeneral()
		
		
		If m_iTaskType = CESEnum_wfTaskType.PROC Then
			'编辑授权信息
			EditAuth()
			
			'编辑流程文件,附件与消息节点信息
			EditProc()
			
			'编辑数据传递信息
			EditDataTrans()
		Else
			'编辑截止
			EditDeadLine()
			
			If m_iTaskType = CESEnum_wfTaskType.Physical Then
				'编辑授权信息
				EditAuth()
			End If
		End If
		
	End Sub
	
	Private Sub EditDataTrans()
		Dim i As Integer
		Dim dataTrainItem As CESType_wftDataTran
		Dim Index As Integer
		
		With m_oWfTask
			For i = 0 To .DataTrans.Count - 1
				dataTrainItem = .DataTrans.Item(i)
				
				' Rows are matched on column 5. An item with no matching row is skipped, and the
				' items after it are still shown.
				Index = grdTrans.FindRow(5, dataTrainItem.RtfIdTo, 0)
				' A negative Index means FindRow found no row.
				If Index < 0 Then Continue For
				
				grdTrans.Rows(Index).Cells(0).Value = dataTrainItem.RtfIdFrom
				' Column 6 takes a Boolean: False when IfIndex is 0, True for any other value.
				grdTrans.Text(Index, 6) = (dataTrainItem.IfIndex <> 0)
			Next 
		End With
	End Sub
End Class
