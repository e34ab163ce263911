' Shows a modal dialog for editing a workflow task's name and, when the task is part of a joint,
' whether it carries joint data and which data-transfer fields that data uses. ShowAndReturn
' stores the task and its context in fields before ShowDialog, because the Load handler reads them
' to fill the condition combo and grid from the repository and, for an existing task, to restore
' earlier choices through InitData. OK checks the name and the field selection, writes the results
' onto the task, and closes. Only an OK result hands the task back to the caller's variable.
Option Compare Text
Option Strict Off
Option Explicit On 

Imports ESCore.DataBase
Imports ESCore.Sys

Friend Class frmDgn_wfJoint
    Inherits BaseDialogForm

    Private m_oWfTask As New cWfTask
    Private m_oRepo As New cWorkflowRepo
    Private m_sRtId As String
    ''' <summary>
    ''' Semicolon-separated list of task names that are already taken. OK rejects the entered name
    ''' if it appears in this list.
    ''' </summary>
    Private m_sTasksExists As String
    Private m_bInJoint As Boolean
    Private m_bNew As Boolean

    Private Sub cboCond_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboCond.SelectedIndexChanged
        If Not m_bInJoint Then Exit Sub
        ' ItemData 0 means "no joint data". Choosing it unchecks every grid row, so no field
        ' selection stays behind.
        If cboCond.ItemData = 0 Then
            grd.CheckedAllCol(0, False, True)
        End If
    End Sub

    Private Sub CmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim i As Integer
        Dim oJoint As CESType_wftJointCond
        Dim bAnyChecked As Boolean

        On Error Resume Next
        If PubFunc.ClearSpecChar(txtTaskName.Text) = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(100100003), True, ResourceControl.LoadResString(100934))
            txtTaskName.Focus()
            Exit Sub
        End If
        ' Both sides are wrapped in semicolons so only whole names match. With "A;BC", the name
        ' "B" searches ";A;BC;" for ";B;" and finds nothing.
        If InStr(1, ";" + m_sTasksExists + ";", ";" + PubFunc.ClearSpecChar(txtTaskName.Text) + ";") > 0 Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(100100002), True, ResourceControl.LoadResString(100877))
            txtTaskName.Focus()
            Exit Sub
        End If

        ' At least one checked row is required only when the task is in a joint and the combo's
        ' ItemData is 1.
        If m_bInJoint AndAlso CBool(cboCond.ItemData) Then
            For i = 0 To grd.RowCount - 1
                If grd.Checked(i) Then bAnyChecked = True
            Next i
            If Not bAnyChecked Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(100100001), True, ResourceControl.LoadResString(100894))
                grd.Focus()
                Exit Sub
            End If
        End If
		
		m_oWfTask.TName = PubFunc.ClearSpecChar(txtTaskName.Text)
		m_oWfTask.RtId = m_sRtId
        ' The list is emptied before it is rebuilt, so re-editing cannot duplicate entries. A task
        ' outside a joint leaves with no conditions.
        m_oWfTask.JointConds.Clear()
		If m_bInJoint Then
			m_oWfTask.IfJointData = CBool(cboCond.ItemData)
			If m_oWfTask.IfJointData Then
				With grd
					For i = 0 To .RowCount - 1
						If .Checked(i) Then
							oJoint = New CESType_wftJointCond
							' Grid columns 1 to 3 hold the transfer name, target field id and
							' target field name, in the order SetRow writes them in Load.
							oJoint.RtfId = CInt(.Text(i, 2))
							oJoint.RtfName = .Text(i, 3)
							oJoint.DtName = .Text(i, 1)
							m_oWfTask.JointConds.Add(oJoint)
						End If
					Next i
				End With
                If m_oWfTask.JointConds.Count <= 0 Then
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(100100001), True, ResourceControl.LoadResString(100894))
                    grd.Focus()
                    Exit Sub
                End If
			End If
		Else
			m_oWfTask.IfJointData = False
		End If
		
		Me.DialogResult = Windows.Forms.DialogResult.OK
		Me.Close()
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
	
    Private Sub frmDgn_wfJoint_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load
        Dim i As Integer
        Dim oDTs As cWftDataTrans

        ' Errors here propagate to the caller, including the one raised below when the repository
        ' fails.
        On Error GoTo 0

        cboCond.Clear()
        If m_bInJoint Then
            For i = 0 To 1
                ' Adds items 0 and 1 with resource ids 10034805 and 10034806. CBool later reads
                ' the item data 0 or 1 as False or True.
                cboCond.AddItem(i, ResourceControl.LoadResString("100" & CStr(34805 + i)), True)
            Next i
            With grd
                .Rows.Clear()
                .ClearCols()
                .AddCol(ResourceControl.LoadResString(100828, "数据传递"), 120, , , DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
                ' This zero-width column keeps the field id hidden. InitData searches it to
                ' re-check saved conditions.
                .AddCol("", 0, , , DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
                .AddCol(ResourceControl.LoadResString(100829, "传递字段"), 200, , , DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
                .ChkMultiSelect = True
            End With

            oDTs = New cWftDataTrans
            m_oRepo.Connect(gModule.g_newConnState, "", "")
            oDTs = m_oRepo.GetDtFlds(m_sRtId)
            ' A Nothing result from GetDtFlds means failure, so the repository's error number and
            ' text are raised.
            If oDTs Is Nothing Then Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            With grd
                .RowCount = oDTs.Count
                For i = 0 To oDTs.Count - 1
                    grd.SetRow(i, oDTs.Item(i).DtName, oDTs.Item(i).RtfIdTo, oDTs.Item(i).RtfNameTo)
                Next i
            End With
            oDTs = Nothing
        End If


        txtTaskName.Text = m_oWfTask.TName
        If Not m_bNew Then
            ' New tasks skip InitData, so no grid rows start checked.
            Call InitData()
        End If
        SSTab1.Visible = m_bInJoint
    End Sub


    Private Sub InitData()
        Dim i, j As Integer

        With m_oWfTask
            cboCond.ItemData = IIf(m_bInJoint And .IfJointData, 1, 0)
            If m_bInJoint Then
                For i = 0 To m_oWfTask.JointConds.Count - 1
                    ' A saved condition whose field id is not in the grid gives j = -1 and is
                    ' skipped.
                    j = grd.FindRow(2, m_oWfTask.JointConds(i).RtfId, 0)
                    If j > -1 Then
                        grd.Checked(j) = True
                    End If
                Next i
            End If
        End With
    End Sub

    Public Function ShowAndReturn(ByRef task As cWfTask, ByVal bNew As Boolean, ByVal tasksExists As String, ByVal inJoint As Boolean) As Windows.Forms.DialogResult
        m_oWfTask = task
        m_sRtId = task.RtId
        m_bNew = bNew
        m_sTasksExists = tasksExists
        m_bInJoint = inJoint
        If Not m_bInJoint Then
            ' Outside a joint, Load hides the tab, so the form is shrunk and Panel1 moves up to
            ' fill the gap.
            Me.Height = 93
            Me.Panel1.Top = 33
        End If

        ShowAndReturn = Me.ShowDialog()
        If ShowAndReturn = Windows.Forms.DialogResult.OK Then
            ' The caller's variable is reassigned only on OK.
            task = m_oWfTask
        End If
        m_oWfTask = Nothing
    End Function
End Class
