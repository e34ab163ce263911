' Presents a modal choice among rule types as radio buttons and hands the choice back through
' ShowAndReturn's ByRef arguments. ShowAndReturn stores the incoming values in fields before
' calling ShowDialog. The Load handler builds the option tables and calls ShowCap, which hides,
' checks, numbers and stacks the options. Click handlers then overwrite m_iRuleType until OK or
' Cancel closes the form.
Option Compare Text
Option Strict Off
Option Explicit On
Friend Class frmDgn_RuleType
	Inherits BaseDialogForm
	
    Dim m_iRuleType As Integer
    Dim m_bSmsOpen As Boolean
    Dim m_bEmailOpen As Boolean
	Private Const cstRuleTop As Integer = 36
	''' <summary>
	''' Display order of rule types; ShowCap numbers the visible options in this order, not by rule
	''' value.
	''' </summary>
	Dim m_arrRuleList() As Integer
	Private Const cstRuleSpace As Integer = 36
	''' <summary>
	''' Indexed by rule type, so slots 9 and 10 are Nothing. Option 8 is not in the display list, so
	''' ShowCap never hides, renumbers or moves it and can only disable it.
	''' </summary>
	Dim m_arrOpt() As RadioButton
	
	Public Function ShowAndReturn(ByRef iRuleType As Short, ByRef bSmsOpen As Boolean, ByRef bEmailOpen As Boolean) As DialogResult
        m_iRuleType = iRuleType
        m_bSmsOpen = bSmsOpen
        m_bEmailOpen = bEmailOpen
        ShowAndReturn = ShowDialog()
        ' On OK the fields flow back to the caller. On Cancel iRuleType becomes 100 while both
        ' flags keep their passed values.
        If ShowAndReturn = DialogResult.OK Then
            iRuleType = m_iRuleType
            bSmsOpen = m_bSmsOpen
            bEmailOpen = m_bEmailOpen
        ElseIf ShowAndReturn = DialogResult.Cancel Then
            iRuleType = 100
        End If
        Exit Function
	End Function

	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub
	
	Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Close()
	End Sub
	
	Private Sub frmDgn_RuleType_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
		m_arrRuleList = New Integer() {0, 1, 3, 4, 2, 7, 5, 6, 11, 12}
        m_arrOpt = New System.Windows.Forms.RadioButton() {_optType_0, _optType_1, _optType_2, _optType_3, _optType_4, _optType_5, _optType_6, _optType_7, _optType_8, Nothing, Nothing, _optType_11, _optType_12}
		
		ShowCap(m_iRuleType)
		
	End Sub
	
	Private Sub OptType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optType_7.Click, _optType_6.Click, _optType_5.Click, _optType_4.Click, _optType_3.Click, _optType_2.Click, _optType_11.Click, _optType_12.Click, _optType_1.Click, _optType_0.Click, _optType_8.Click
		
        If sender.Checked Then
            Dim intIndex As Integer
            ' InStrRev gives the 1-based position of the last underscore, which as a 0-based
            ' Substring start skips that underscore: "_optType_11" yields "11".
            Dim i As Integer = InStrRev(sender.Name.ToString, "_")
            intIndex = CType(sender.Name.ToString.Substring(i), Integer)
            ' Option 8 stands for rule type 9.
            If intIndex <> 8 Then
                m_iRuleType = intIndex
            Else
                m_iRuleType = 9
            End If
        End If
	End Sub
	
	Private Sub ShowCap(ByVal ruleType As Integer)
		Dim i As Integer
		Dim bSupportCad As Boolean = True
		Dim bShow As Boolean
		Dim iOptCnt As Integer
		
		If DMConst.SupportedCADs = "" Then
			bSupportCad = False
		End If
		For i = 0 To UBound(m_arrRuleList)
			Select Case m_arrRuleList(i)
				Case 0 '常规业务
					' Any value but -3 checks option 0 and resets the selection to 0, whatever
					' type was passed in. With -3, option 0 is hidden and option 1 is checked
					' instead. With -2, only option 0 stays visible.
					bShow = ruleType <> -3
					If bShow Then
						m_arrOpt(m_arrRuleList(i)).Checked = True
                        m_iRuleType = 0
                    End If
				Case 1 '无证业务
					bShow = ruleType <> -2
					If ruleType = -3 Then
						m_arrOpt(m_arrRuleList(i)).Checked = True
                        m_iRuleType = 1
                    End If
				Case 2, 3, 4, 7
					bShow = ruleType <> -2
				Case 6
					bShow = (m_bEmailOpen) And ruleType <> -2
				Case 5
					bShow = (m_bSmsOpen) And ruleType <> -2
				Case 11
					bShow = ruleType <> -2
				Case 12
					' Option 12 also needs g_iFeature above 3.
					bShow = Not (DMConst.g_iFeature <= 3 OrElse ruleType = -2)
				Case Else
			End Select
			m_arrOpt(m_arrRuleList(i)).Visible = bShow
			If bShow Then
				' Option 0 counts toward the numbering but keeps its own text and position. With
				' option 0 visible, option 1 becomes "2." at Top 36 + 36 = 72.
				iOptCnt = iOptCnt + 1
				If m_arrRuleList(i) <> 0 Then
					m_arrOpt(m_arrRuleList(i)).Text = CStr(iOptCnt) & "." & GetOptText(m_arrRuleList(i))
					m_arrOpt(m_arrRuleList(i)).Top = cstRuleTop + ((iOptCnt - 1) * cstRuleSpace)
				End If
			End If
		Next i
		If bSupportCad = False Then
			_optType_8.Enabled = False
		End If
	End Sub
	
	Private Function GetOptText(ByVal ruleType As Integer) As String
		Dim msgValue As String = ""
		Select Case ruleType
			Case 11
				msgValue = ResourceControl.LoadResString("40426", "5.事前业务录入")
			Case 1 To 7
				' Types 1 to 7 map to resource ids 4509 to 4515; for example, type 3 loads "4511".
				msgValue = ResourceControl.LoadResString(CStr(4508 + ruleType))
			Case 12
				msgValue = ResourceControl.LoadResString("40824", "6.发送待预约受理表单")
			Case Else
				' Type 0 never reaches here because ShowCap skips it.
				Throw New Exception("No Such Rule Type")
		End Select
		GetOptText = msgValue
	End Function
	
	''' <summary>
	''' Applies the same 8-to-9 mapping as the click handler, then accepts the dialog as if OK were
	''' pressed.
	''' </summary>
	Private Sub OptType_DblClick(ByRef index As Integer)
		If index <> 8 Then
            m_iRuleType = index
        Else
            m_iRuleType = 9
        End If
        Call cmdOk_Click(cmdOk, New System.EventArgs())
	End Sub
End Class
