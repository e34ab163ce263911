' Keeps the task-design dialog's authorization, deadline, target-step and auto-submit controls
' consistent with each other as the user edits them. Both the auth-type combo and the auth-type
' checkboxes go through ChangeScopeEnabled, so the combo must set the checkboxes' Enabled state
' before making that call. Choosing a target step asks m_oRepo for the step's RtId, stores it on
' m_oWfTask, and then reloads the field list with InitDTFlds. The auto-submit checkbox sets the
' shared flag m_bAutoCommit and shows or hides column 7 of grdFlds to match. Option Compare Text
' makes this file's string comparisons, such as the InStr search, case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ES_Declare
Imports ESMbCore12
Imports ESMbCore12.CESEnum_wfRuleItemFields
Imports ESMbCore12.CESEnum_wfAuthType

Imports ESMbCore12.CESInterface_wfRule
Imports ESMbCore12.CESInterface_wfOrg
Imports ESMbCore12.CESInterface_wfTask
Imports ESMbCore12.wfAuthType
Imports LAFDA = ESMbCore12.CESEnum_AppliForm

Imports CN = ESMbCore12.CLDBConst.Names
Imports CLDBConst = ESMbCore12.CLDBConst

Partial Friend Class frmDgn_wfTask
    Inherits BaseDialogForm

    ''' <summary>
    ''' These are declared WithEvents so that handlers in this class can bind to them with Handles
    ''' clauses.
    ''' </summary>
    Private WithEvents LblMessage4 As System.Windows.Forms.Label
    Private WithEvents txtMessage4 As System.Windows.Forms.TextBox
    Private WithEvents chkIfMsg4 As System.Windows.Forms.CheckBox
    Private WithEvents panelMessage5 As System.Windows.Forms.Panel
    Private WithEvents cmdMessage5 As System.Windows.Forms.Button
    Private WithEvents LblMessage5 As System.Windows.Forms.Label
    Private WithEvents txtMessage5 As System.Windows.Forms.TextBox
    Private WithEvents chkIfMsg5 As System.Windows.Forms.CheckBox
    Private WithEvents PanelTodo5 As System.Windows.Forms.Panel
    Private WithEvents PanelTodo4 As System.Windows.Forms.Panel
    Private WithEvents PanelTodo1 As System.Windows.Forms.Panel
    Private WithEvents PanelTodo2 As System.Windows.Forms.Panel
    Private WithEvents PanelTodo3 As System.Windows.Forms.Panel
    Private WithEvents cmdFlds As System.Windows.Forms.Button
    Private WithEvents txtFlds As System.Windows.Forms.TextBox
    Private WithEvents chkBatchDealWi As System.Windows.Forms.CheckBox
    Private WithEvents chkPrintRead As System.Windows.Forms.CheckBox
    Private WithEvents cboSendBackTask As Ocx11.MyCbo    '回退到指定环节
    Private WithEvents panelMessage6 As System.Windows.Forms.Panel
    Private WithEvents PanelTodo6 As System.Windows.Forms.Panel
    Private WithEvents cmdMessage6 As System.Windows.Forms.Button
    Private WithEvents LblMessage6 As System.Windows.Forms.Label
    Private WithEvents txtMessage6 As System.Windows.Forms.TextBox
    Private WithEvents chkIfMsg6 As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' Choosing EsRelation disables all four auth-type checkboxes. The call below then disables
    ''' every scope control too, because each rule there also requires its checkbox to be enabled.
    ''' </summary>
    Private Sub cboAuthType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboAuthType.SelectedIndexChanged
        _chkAuthType_0.Enabled = Not (cboAuthType.ItemData = CESEnum_wfAuthType.EsRelation)
        _chkAuthType_1.Enabled = Not (cboAuthType.ItemData = CESEnum_wfAuthType.EsRelation)
        _chkAuthType_2.Enabled = Not (cboAuthType.ItemData = CESEnum_wfAuthType.EsRelation)
        _chkAuthType_3.Enabled = Not (cboAuthType.ItemData = CESEnum_wfAuthType.EsRelation)
        Call ChangeScopeEnabled()
    End Sub

    ''' <summary>
    ''' For _cboDlUnit_0 the unit comes from SelectedIndex, and for _cboDlUnit_1 it comes from
    ''' ItemData. Only a choice in _cboDlUnit_1 can show a picker.
    ''' </summary>
    Private Sub _cboDlUnit_1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cboDlUnit_1.SelectedIndexChanged
        Dim idx As Integer
        Dim cboIdx As Integer

        If sender.Equals(_cboDlUnit_0) Then
            cboIdx = 0
            idx = _cboDlUnit_0.SelectedIndex
        Else
            idx = _cboDlUnit_1.ItemData
            cboIdx = 1
        End If

        ' Both pickers are hidden first, so switching from Day to Week, or to any other unit,
        ' never leaves a stale picker showing.
        cboDlDay.Visible = False
        cboDlWk.Visible = False

        If cboIdx = 1 Then
            'the _cboDlUnit_1 is selected
            If idx = wfDunUnit.Day Then 'day
                cboDlDay.Visible = True
                ' BringToFront lifts the shown picker above its sibling controls.
                cboDlDay.BringToFront()
            ElseIf idx = wfDunUnit.Week Then 'week
                cboDlWk.Visible = True
                cboDlWk.BringToFront()
            End If
        End If
    End Sub

    ''' <summary>
    ''' 初始化任务流节点名称（目的节点）
    ''' </summary>
    Private Sub InitTasks(ByRef pId As Integer)
        Dim sTasks As String, sName As String
        Dim iPosi As Integer, i As Integer, sTasksArray() As String

        cboTransTask.Clear()

        ' Each entry has the form "id:name", separated by ";". For example, "3:Approve;5:Review"
        ' adds item 3 "Approve" and item 5 "Review". An entry without ":" is skipped, and
        ' any text after a second ":" is dropped.
        sTasks = m_oRepo.GetAllTasks(pId)
        ' An empty result adds one placeholder entry with id -1 in place of any real steps.
        If sTasks = "" Then
            cboTransTask.AddItem(-1, "无可用任务流的环节", True)
        Else
            sTasksArray = Split(sTasks, ";")
            For i = 0 To UBound(sTasksArray)
                sName = sTasksArray(i)
                If InStr(sName, ":") > 0 Then
                    ' With Option Strict Off, the id text is converted to Integer implicitly, so
                    ' an entry like "x:Name" throws InvalidCastException.
                    iPosi = Split(sName, ":")(0)
                    cboTransTask.AddItem(iPosi, Split(sName, ":")(1), True)
                End If
            Next
        End If
        cboTransTask.ItemData = -1
    End Sub

    ''' <summary>
    ''' An empty RtId from the repository stops the handler before anything changes, so RtIdNew
    ''' keeps its previous value.
    ''' </summary>
    Private Sub cboTransTask_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTransTask.SelectedIndexChanged
        Dim sRtId As String
        If cboTransTask.Text = "" Then Exit Sub
        'RtId是环节内部名称，在业务起源中统一使用，不是环节的code
        sRtId = m_oRepo.GetTaskRtId(cboTransTask.ItemData)

        If sRtId = "" Then Exit Sub
        m_oWfTask.RtIdNew = sRtId
        Call InitDTFlds(sRtId)
    End Sub

    Private Sub chkAllRead_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAllRead.CheckStateChanged
        ' Every row's column-0 box in grdRuleRead follows chkAllRead.
        grdRuleRead.CheckedAllCol(0, chkAllRead.Checked, True)
    End Sub

    Private Sub chkAllWrite_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAllWrite.CheckStateChanged
        ' Every row's column-0 box in grdRuleWrite follows chkAllWrite.
        grdRuleWrite.CheckedAllCol(0, chkAllWrite.Checked, True)
    End Sub

    Private Sub chkAuthType_CheckStateChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles chkAuthType.CheckStateChanged
        ChangeScopeEnabled()
    End Sub
    ''' <summary>
    ''' Each scope control is enabled only when its auth-type checkbox is both ticked and enabled.
    ''' Indeterminate counts as ticked, because the first three rules test against Unchecked, and
    ''' CheckBox.Checked is also true for Indeterminate. For example, if _chkAuthType_0 is checked
    ''' but was disabled by EsRelation, cmdSelectJob and txtRoleNames stay disabled.
    ''' </summary>
    Private Sub ChangeScopeEnabled()
        cmdSelectJob.Enabled = (_chkAuthType_0.CheckState <> CheckState.Unchecked) And _chkAuthType_0.Enabled
        txtRoleNames.Enabled = cmdSelectJob.Enabled
        cboActorType.Enabled = (_chkAuthType_1.CheckState <> CheckState.Unchecked) And _chkAuthType_1.Enabled
        _chkRelation_0.Enabled = cboActorType.Enabled
        _chkRelation_1.Enabled = cboActorType.Enabled
        _chkRelation_2.Enabled = cboActorType.Enabled
        _chkRelation_3.Enabled = cboActorType.Enabled
        CboMean.Enabled = (_chkAuthType_2.CheckState <> CheckState.Unchecked) And _chkAuthType_2.Enabled
        cboFlds.Enabled = CboMean.Enabled
        Label5.Enabled = CboMean.Enabled
        Label7.Enabled = CboMean.Enabled
        cmdFlds.Enabled = CboMean.Enabled
        btnSelectUser.Enabled = (_chkAuthType_3.Checked = True) AndAlso _chkAuthType_3.Enabled
        txtUserName.Enabled = btnSelectUser.Enabled
    End Sub

    Private Sub chkAutoSubmit_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAutoSubmit.CheckStateChanged
        ' A checked but disabled box still leaves m_bAutoCommit False.
        m_bAutoCommit = chkAutoSubmit.Enabled And chkAutoSubmit.Checked
        ' Setting width 0 together with Visible False hides column 7. When the column is shown
        ' again, it gets a fixed width of 120.
        grdFlds.Columns.Item(7).Width = IIf(m_bAutoCommit, 120, 0)
        grdFlds.Columns.Item(7).Visible = m_bAutoCommit
    End Sub

End Class
