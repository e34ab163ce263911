' Modal picker that lists workflows for a given id in a single-select grid and returns the chosen
' id and name to the caller. ShowAndReturn stores the incoming id before showing the dialog, and
' the Load handler uses it to fill the grid from the repository and preselect the matching row.
' The OK handler copies the current row's cells into fields, which ShowAndReturn converts and
' hands back once the dialog has closed.
Option Compare Text

Public Class frmDgn_TransProcSelect
    Private m_iPid As Integer
    Private m_iSelectedPid As String
    Private m_sSelectedWfName As String
    Private Enum GridWorkflow_GH
        WfName = 1
        PId = 2
    End Enum

    ''' <summary>
    ''' m_iPid must be set before ShowDialog because Load reads it, and the ByRef outputs are
    ''' assigned only after the dialog closes.
    ''' </summary>
    Public Function ShowAndReturn(ByVal pid As Integer, ByRef selectedPid As Integer, ByRef selectedWfName As String) As DialogResult
        m_iPid = pid
        Me.ShowDialog()
        selectedPid = CInt(m_iSelectedPid)
        selectedWfName = m_sSelectedWfName
        Return Me.DialogResult
    End Function

    Private Sub frmDgn_TransProcSelect_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        InitGridWorkFlow()
        InitSearchBox()
    End Sub

    Private Sub InitSearchBox()
        uo_Search.Grid = Me.GridWorkflow
    End Sub

    Private Sub InitGridWorkFlow()
        With Me.GridWorkflow
            .AddCol("名称", 200)
            ' Zero width keeps the id column in the grid for btnOk to read.
            .AddCol("PId", 0)
            .MultiSelect = False
        End With

        Dim moudleRepo As New cWorkflowRepo
        moudleRepo.Connect(g_newConnState)
        Dim strAll = moudleRepo.GetAllWfs(Me.m_iPid)
        ' An empty result returns with the columns added but no rows.
        If String.IsNullOrEmpty(strAll) Then
            Return
        End If

        ' Entries are pipe-separated "first:second" pairs, for example "5:Approve|7:Review" with
        ' pid 7 gives two rows, and row 1 becomes current because its first field 7 equals pid.
        Dim wfArray As String() = strAll.Split("|")
        Me.GridWorkflow.RowCount = wfArray.Length
        Dim selectColumnText As String = ""
        Dim selectColumnCode As String = ""
        Dim rowCount As Integer = 0
        For i = 0 To wfArray.Length - 1
            selectColumnText = wfArray(i).Split(":")(0)
            selectColumnCode = wfArray(i).Split(":")(1)
            Me.GridWorkflow.SetRow(i, selectColumnCode, selectColumnText)
            If CDbl(selectColumnText) = Me.m_iPid Then
                '使当前行呈选中状态
                Me.GridWorkflow.CurrentCell = Me.GridWorkflow.Rows(i).Cells(0)
            End If
        Next

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click

        ' The enum values are the column indexes passed to Text for the current row.
        Me.m_iSelectedPid = Me.GridWorkflow.Text(Me.GridWorkflow.CurrentRowIndex, GridWorkflow_GH.PId)
        Me.m_sSelectedWfName = Me.GridWorkflow.Text(Me.GridWorkflow.CurrentRowIndex, GridWorkflow_GH.WfName)

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
