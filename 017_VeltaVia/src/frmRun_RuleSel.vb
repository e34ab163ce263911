' A modal dialog lets the user choose which rules to run from two collections: query rules and
' update rules. ShowAndReturn stores the route id and both collections, then shows the form. The
' Load handler fills a checkbox grid from the two collections, and selecting a row shows that
' row's description below the grid. OK collects the checked rows into a list of ids and a list of
' names, and those lists reach the caller's ByRef arguments only when the dialog closes with OK.
' Option Compare Text makes the string comparisons in this file case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On
Imports ESCore
Imports AppData
Imports ESPublic
Imports ESUtilities
Friend Class frmRun_RuleSel
	Inherits BaseDialogForm
	
	Private m_sRtId As String
	Private m_oRuleQrys As cRuleQrys
	Private m_sRules As String
	Private m_oRuleUpds As cRules
	Private m_sRuleUpdNames As String
	''' <summary>
	''' Set in ShowRules; when True, every description is blanked and the description area stays
	''' hidden.
	''' </summary>
	Private m_bHidden As Boolean
	
	''' <summary>
	''' Column indexes passed to grd.Text: Desc, Id and Type follow Name as 2, 3 and 4.
	''' </summary>
	Public Enum GrdHeader
		eColName = 1
		eColDesc
		eColId
		eColType
	End Enum
	
	Public Function ShowAndReturn(ByRef rules As String, ByVal rtId As String, ByVal ruleQrys As cRuleQrys, ByVal ruleUpds As cRules, ByRef ruleUpdNames As String) As DialogResult
		m_sRtId = rtId
		m_oRuleQrys = ruleQrys
		m_oRuleUpds = ruleUpds
		MyBase.ShowAndReturn()
		ShowAndReturn = Me.DialogResult
		' On Cancel or close, the caller's rules and ruleUpdNames keep their previous values.
		If Me.DialogResult = DialogResult.OK Then
			rules = m_sRules
			ruleUpdNames = m_sRuleUpdNames
		End If
	End Function
	
	Private Sub CancelButton_Renamed_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelButton_Renamed.Click
		On Error GoTo EventErr
		
		
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
		Exit Sub
EventErr: 
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
	End Sub
	
	Private Sub frmRun_RuleSel_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		On Error GoTo EventErr
		
		' With no route id supplied, the first query rule's RtId is used; an empty collection
		' leaves it empty.
		If (Len(m_sRtId) = 0) And (Not m_oRuleQrys Is Nothing) Then
			If m_oRuleQrys.Count > 0 Then m_sRtId = m_oRuleQrys.Item(0).RtId
		End If
		
		Call InitGrid()
		Call ShowRules()
		
EventExit: 
		grd.Refresh()
		Exit Sub
EventErr: 
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume EventExit
	End Sub
	
	Private Sub ShowRules()
		Dim m_oRuleQry As cRuleQry
		Dim m_oRuleUpd As cRuleBase
		Dim lPos As Integer
		Dim iRow As Integer
		Dim sRtState As String
		
		' Only the part before StateSplitChar is used, so "A" & StateSplitChar & "B" gives
		' sRtState "A".
		lPos = InStr(1, m_sRtId, StateSplitChar)
		If lPos = 0 Then
			sRtState = m_sRtId
		Else
			sRtState = Mid(m_sRtId, 1, lPos - 1)
		End If
		
		' Wrapping both the hidden list and the key in StatesBosHided matches whole entries only,
		' so a state that is merely a substring of a hidden entry does not count.
		lPos = InStr(1, StatesBosHided & gsReportsHidden & StatesBosHided, StatesBosHided & sRtState & StatesBosHided, CompareMethod.Text)
		m_bHidden = (lPos > 0)
		
		' Query-rule rows are appended before update-rule rows; a description is blanked when the
		' form is hidden or the rule has AppHide set.
		For iRow = 0 To m_oRuleQrys.Count - 1
			m_oRuleQry = m_oRuleQrys.Item(iRow)
			With m_oRuleQry
				If PubFunc.ItemExists(0, .Op) Then
					grd.RowCount = grd.RowCount + 1
					grd.SetRow(grd.RowCount - 1, .RuleName, IIf(m_bHidden Or .AppHide, "", .RuleDesc), .RuleId, CInt(.RuleType))
				End If
			End With
		Next 
		
		For iRow = 0 To m_oRuleUpds.Count - 1
			m_oRuleUpd = m_oRuleUpds.Item(iRow)
			With m_oRuleUpd
				If PubFunc.ItemExists(4, .Op) Then
					grd.RowCount = grd.RowCount + 1
					grd.SetRow(grd.RowCount - 1, .RuleName, IIf(m_bHidden Or .AppHide, "", .RuleDesc), .RuleId, CInt(.RuleType))
				End If
			End With
		Next 
		
		grd.AutoResizeColumns()
		grd.SelectedRow(0)
		' Calling the handler directly makes the description area match the first row, whether or
		' not SelectedRow raised the event.
		Call grd_SelectionChanged(grd, New System.EventArgs())
	End Sub
	
	Private Sub InitGrid()
		On Error GoTo EventErr
		
		With grd
			.ClearCols()
			' Only the name column is visible; the zero-width columns hold description, id and
			' type for later reads through GrdHeader.
			.AddCol(ResourceControl.LoadResString(8158), 610)
			.AddCol("", 0)
			.AddCol("", 0)
			.AddCol("", 0)
			.ChkMultiSelect = True
		End With
		Exit Sub
EventErr: 
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
	End Sub
	
	Private Sub grd_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grd.SelectionChanged
		Dim sName As String
		
		sName = grd.Text(grd.CurrentRowIndex, GrdHeader.eColName)
		If grd.CurrentRowIndex >= 0 And Len(sName) > 0 And Not m_bHidden Then
			Call ShowRuleDescription(txtRule, grd.Text(grd.CurrentRowIndex, GrdHeader.eColDesc))
			Label2.Text = "位于此处的报表名称：" & sName & ResourceControl.LoadResString(10003)
		Else
			txtRule.Text = ""
			Label2.Text = "无可执行的项目。"
		End If
		
		' The Visible checks make the grid grow or shrink only once per change of state, so
		' repeated selections do not change its height further.
		If txtRule.Text = "" Then
			If txtRule.Visible = True Then
				txtRule.Visible = False
				Label2.Visible = False
				Line1.Visible = False
				grd.Height = grd.Height + txtRule.Height + Label2.Height
			End If
		Else
			If txtRule.Visible = False Then
				txtRule.Visible = True
				Label2.Visible = True
				Line1.Visible = True
				grd.Height = grd.Height - txtRule.Height - Label2.Height
			End If
		End If
	End Sub
	
	Private Sub OKButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OKButton.Click
		On Error GoTo EventErr
		
		Dim sName As String
		Dim sNames As String
		Dim sUpds As String
		Dim iRow As Integer
		Dim lType As Integer
		    
		sNames = ""
		sUpds = ""
		For iRow = 0 To grd.RowCount - 1
			sName = grd.Text(iRow, GrdHeader.eColId)
			' lType is 1 only for checked query or exchange rows; their ids get a leading ";" that
			' is stripped afterwards, so ids 7 and 9 build ";7;9" and end as "7;9".
			lType = IIf((grd.Text(iRow, GrdHeader.eColType) = RuleTypes.T_Name(RuleType.eQuery) Or grd.Text(iRow, GrdHeader.eColType) = RuleTypes.T_Name(RuleType.eExchange)) And grd.Checked(iRow), 1, 0)
			If lType And (Len(sName) > 0) Then sNames = sNames & ";" & sName
			' Rows of these seven types go on to the name collection; every other type skips to
			' the next row.
			Select Case grd.Text(iRow, GrdHeader.eColType)
				Case RuleTypes.T_Name(RuleType.eReport), _
					 RuleTypes.T_Name(RuleType.eCrItems), _
					 RuleTypes.T_Name(RuleType.eExport), _
					 RuleTypes.T_Name(RuleType.etAdd), _
					 RuleTypes.T_Name(RuleType.eAlter), _
					 RuleTypes.T_Name(RuleType.eRemove), _
					RuleTypes.T_Name(RuleType.eReportDeal)
					
				Case Else
					GoTo continue_For
			End Select
			If grd.Checked(iRow) Then
				' For these rows the display name, not the id, is added to the update list.
				sUpds = AppItemToList(grd.Text(iRow, GrdHeader.eColName), sUpds, ModUiExpFunc.TMP_SPLIT_CHR, False)
			End If
			
continue_For: 
		Next 
		If Len(sNames) > 0 Then sNames = Mid(sNames, 2)
		' With nothing checked, a message is shown and the dialog stays open.
		If (Len(sNames) = 0) And (Len(sUpds) = 0) Then
			Call ErrorControl.EchoMsg(ResourceControl.LoadResString(ModMain_new.gcEmptyChoose, ";请选择要执行的操作。"))
			Exit Sub
		End If
		
		m_sRules = sNames
		m_sRuleUpdNames = sUpds
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Close()
		Exit Sub
EventErr: 
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
	End Sub
	
	Private Sub grd_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellContentClick
		
	End Sub
End Class
