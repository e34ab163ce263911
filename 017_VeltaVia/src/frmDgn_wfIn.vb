' Modal dialog that edits a workflow task's name. The caller passes the task and a comma-separated
' list of existing names to ShowAndReturn, which holds them in fields for the dialog's lifetime.
' Load sets the caption and label by task type. OK accepts only a non-empty, numeric, unlisted
' name and writes it into the task.
Option Compare Text
Partial Friend Class frmDgn_wfIn
    Inherits BaseDialogForm

	'******************************************************************************************************
	'<functionName>：增加实例的对话框，用于工作流的定义
	'******************************************************************************************************

    Private m_bOK As Boolean

    Private m_oWfTask As New cWfTask
    '对于增加的实例要判断该名字是否存在了
    Private m_sTasksExists As String
    Private m_bNew As Boolean

    Private Sub CmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdOk.Click
        On Error Resume Next

        ' The cleaned text is written back, so the later checks and the stored name use it.
        txtTaskName.Text = ClearSpecChar(txtTaskName.Text)
        If txtTaskName.Text = "" Then
            EchoMsg(LoadResString(34700), True, LoadResString(34501))
            txtTaskName.Focus()
            Exit Sub
        ElseIf Not IsNumeric(txtTaskName.Text) Then
            EchoMsg(LoadResString(34701), True, LoadResString(34501))
            txtTaskName.Focus()
            Exit Sub
        End If

        ' Wrapping both sides in commas matches whole entries only: with "1,12", name "1" hits
        ' ",1," but "2" does not match inside "12".
        Dim sTemp As String = "," & m_sTasksExists & ","

        If InStr(1, sTemp, "," & txtTaskName.Text & ",", CompareMethod.Text) > 0 Then
            EchoMsg(LoadResString(34702), True, LoadResString(34501))
            txtTaskName.Focus()
            Exit Sub
        End If

        With m_oWfTask
            .TName = txtTaskName.Text
        End With

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub


    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    Private Sub frmDgn_wfIn_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Caption and label text depend on whether the task is a node type.
        Me.Text = LoadResString("34703" & CStr(IIf(m_oWfTask.TType = CESEnum_wfTaskType.eWfNodeType, 34706, 34704)))
        Label1.Text = LoadResString("34705" & CStr(IIf(m_oWfTask.TType = CESEnum_wfTaskType.eWfNodeType, 34707, 34700)))
        txtTaskName.Text = m_oWfTask.TName

    End Sub

    Public Function ShowAndReturn(ByRef task As cWfTask, ByVal bNew As Boolean, ByVal tasksExists As String) As System.Windows.Forms.DialogResult
        m_oWfTask = task
        m_bNew = bNew
        m_sTasksExists = tasksExists

        ' ShowDialog blocks until OK or Cancel closes the form, then the task is handed back and
        ' the field released.
        ShowAndReturn = ShowDialog()
        task = m_oWfTask
        m_oWfTask = Nothing
    End Function
End Class
