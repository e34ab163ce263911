' A dialog that lists rule input variables in a grid, lets the user type a value for each, and
' checks number and date entries before joining them into one delimited string. ShowAndReturn
' stores the input list before showing the form, Load fills the grid from it, and OK builds the
' result that ShowAndReturn returns only on OK.
Option Compare Text
Option Strict Off
Option Explicit On


Imports ESCore

Friend Class frmRun_RuleInput
	Inherits BaseDialogForm
	'录入规则值
	
	'记录各个变量的值（数组）
	Private m_sInputs As String
	''' <summary>
	''' Built by btnOk_Click and read back by ShowAndReturn.
	''' </summary>
	Private m_sInputsVar As String
	
	Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub
	
	Private Sub frmRun_RuleInput_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
		On Error GoTo errHandle
		
		
		With Me.grd 
			
			.ClearCols()
			.AddCol(ResourceControl.LoadResString(SSTR_CHS_ARGNAME), 180) 
            .AddCol(ResourceControl.LoadResString(SSTR_CHS_ARGVALUE), 180, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESEnum_GridEdit_TextBox)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESEnum_GridEdit_Normal) '类型列
			
		End With
		
		Dim aVars() As String
		aVars = Split(Me.m_sInputs, SSTR_MARK_INPUTS)
		Me.grd.RowCount = UBound(aVars) + 1
		
		Dim i As Integer
        For i = 0 To UBound(aVars)
            ' Each item is split on the attribute mark: part 0 is the name and part 1 the type
            ' code. The type code goes into the zero-width third column. An item without the mark
            ' fails at index 1 and ends up in errHandle.
            grd.SetRow(i, New Object() {Split(aVars(i), SSTR_MARK_INPUTS_ITEMATTR)(0), "", Split(aVars(i), SSTR_MARK_INPUTS_ITEMATTR)(1)})
        Next i
		Exit Sub
errHandle: 
		Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
	End Sub
	
	Private Sub btnOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOk.Click
		
		On Error GoTo errHandle
		
		Dim sName As String
		Dim value As String
		Dim typ As CESEnum_BaseType
		Dim i As Integer
		Dim sInputs As String
		sInputs = ""
		
        For i = 0 To Me.grd.RowCount - 1
            sName = Me.grd.Text(i, 1)
            value = Me.grd.Text(i, 2)

            typ = CType(Me.grd.Text(i, 3), CESEnum_BaseType)

            Select Case typ
                Case CESEnum_BaseType.ESEnum_BaseType_Number '参数为数字
                    ' Blank values are accepted; only non-blank text must parse.
                    If Trim(value) <> "" AndAlso Not IsNumeric(value) Then
                        Call ErrorControl.EchoMsg(ResourceControl.LoadResString(CStr(23104)))
                        Exit Sub
                    End If
                Case CESEnum_BaseType.ESEnum_BaseType_Date '参数为日期
                    If Trim(value) <> "" AndAlso Not IsDate(value) Then
                        Call ErrorControl.EchoMsg(ResourceControl.LoadResString(CStr(23103)))
                        Exit Sub
                    End If
            End Select


            ' Each name and its value are joined by the item mark before being appended to the
            ' list.
            Call PubFunc.AppItemToList(sName & SSTR_MARK_INPUTSITEM & value, sInputs, SSTR_MARK_INPUTS)
        Next i
		
		' This is reached only when every row passes, so a rejected row keeps the dialog open.
		Me.m_sInputsVar = sInputs
		
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
		
		Me.Close()
		Exit Sub
errHandle: 
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
	End Sub
	
	
	Public Shadows Function ShowAndReturn(ByVal inputs As String, ByRef inputVals As String) As System.Windows.Forms.DialogResult

		Me.m_sInputs = inputs
        MyBase.ShowAndReturn()
		
		ShowAndReturn = Me.DialogResult
		
		If Me.DialogResult = System.Windows.Forms.DialogResult.OK Then
			' On any other result, inputVals is left as the caller passed it.
			inputVals = Me.m_sInputsVar
		End If
		
	End Function
End Class
