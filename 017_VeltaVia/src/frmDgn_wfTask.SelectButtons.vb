' Handles the selection buttons of the workflow-task dialog. The process button fetches a
' "|"-separated list of "id:name" pairs from cWorkflowRepo and lets the user pick one in
' frmPub_ComboToGrid. The chosen id goes into txtTransProc.Tag and its name into
' txtTransProc.Text, and the tasks are reloaded through InitTasks. That Tag is read again on the
' next click and passed to GetAllWfs. The user button fills txtUserName, and it is enabled only
' while _chkAuthType_3 is ticked.
Partial Friend Class frmDgn_wfTask
    Inherits BaseDialogForm

    ''' <summary>
    ''' Grid column indexes start at 1 and rise by one, so BaseType is 9.
    ''' </summary>
    Private Enum CESEnum_GrdCol
        TabName = 1 '表名
        FldId   '字段
        FldName '字段名
        CanEdit '可编辑
        Hidden  '隐藏
        DelData  '删除数据
        ClearAtBack '返回时清除
        AutoCommit  '自动提交
        BaseType    '类型
    End Enum

    Private Sub btnSelectProc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectProc.Click
        Dim aryStr As String()
        Dim sWfs As String
        Dim iTransProcId As Integer
        Dim sTransProcId As String
        Dim iCount As Integer
        Dim sTmp As String = ""
        Dim vOrderIds As Object
        ' IIf evaluates both arguments. An empty Tag gives 0, and a stored id string is converted
        ' to Integer.
        iTransProcId = IIf(txtTransProc.Tag Is Nothing, 0, txtTransProc.Tag)
        iCount = 0
        Dim wfObj As New cWorkflowRepo
        wfObj.Connect(g_newConnState, "", "")
        sWfs = wfObj.GetAllWfs(iTransProcId)
        If sWfs = "" Then
            Exit Sub
        End If
        ' For example, "3:Audit|5:Ship" gives oData {"3"→"Audit", "5"→"Ship"}. Dictionary.Add
        ' throws on a repeated id.
        aryStr = sWfs.Split("|")
        Dim wfId As String = ""
        Dim wfName As String = ""
        Dim oData = New Dictionary(Of String, String)
        For i As Integer = 0 To aryStr.Length - 1 '定义循环
            wfId = aryStr(i).Split(":")(0)
            wfName = aryStr(i).Split(":")(1)
            oData.Add(wfId, wfName)
        Next
        Dim frmSelectWfs = New frmPub_ComboToGrid
        sTransProcId = ""
        If frmSelectWfs.ShowAndReturn(ResourceControl.LoadResString(er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(144750), er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(144766)), ResourceControl.LoadResString(er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(144782), er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t(144798)), oData, sTransProcId) = DialogResult.OK Then
            txtTransProc.Tag = sTransProcId
            txtTransProc.Text = oData.Item(sTransProcId)
            ' The implicit String-to-Integer conversion throws InvalidCastException if the
            ' selected key is not numeric.
            Dim testId As Integer = sTransProcId
            Me.InitTasks(testId)
            sTransProcId = testId
        End If
    End Sub


    Private Sub btnSelectUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectUser.Click
        Dim sUserNames As String = ""
        Dim sJobTitleIds As String = ""
        Dim sJobTitleNames As String = ""
        Dim sDeptId As String = ""
        If PubSelectFunc.SelectUsers(m_sUserIds, sUserNames, sJobTitleIds, sJobTitleNames, sDeptId, "", 0, "", True) Then
            txtUserName.Text = sUserNames
        End If
    End Sub
    Private Sub _chkAuthType_3_CheckedChanged(sender As Object, e As EventArgs) Handles _chkAuthType_3.CheckedChanged
        ' The user-pick button follows this checkbox, so it is usable only for this authorisation
        ' type.
        btnSelectUser.Enabled = _chkAuthType_3.Checked
    End Sub

End Class
