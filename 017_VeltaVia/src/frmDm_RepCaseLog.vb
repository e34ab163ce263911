' Shows, in a modal dialog, the log rows for one record id in a grid. ShowAndReturn stores the id
' in m_sRcId before calling ShowDialog, so the Load handler can query the log repository filtered
' by that id and fill the grid. Any failure, including a Nothing recordset, is raised and then
' reported through EchoError instead of propagating.
Imports CLDBCommon
Imports Ocx11.MyGrid

Public Class frmDm_RepCaseLog
    Public m_sRcId As String
    Private Sub ShowGridLog()
        Try
            Dim filterLog As New CESType_FilterLog
            filterLog.rcIds = m_sRcId
            Dim repo As New ESLogRepo
            repo.Connect(g_newConnState)
            Dim rowCount As Integer = 0
            Dim rs As IESRecordset = repo.GetAll(filterLog, rowCount)
            If rs Is Nothing Then
                Err.Raise(repo.ErrNumber, , repo.ErrDescription)
            End If
            Me.grd.ClearCols()
            ' Only fields 0, 1, 2, 4, 5 and 8 are shown, and the column order here must match the
            ' argument order in SetRow below.
            Me.grd.AddCol(rs.fieldName(0))
            Me.grd.AddCol(rs.fieldName(1))
            Me.grd.AddCol(rs.fieldName(2))
            Me.grd.AddCol(rs.fieldName(4))
            Me.grd.AddCol(rs.fieldName(5))
            Me.grd.AddCol(rs.fieldName(8))
            ' The grid is sized from the recordset count first, then the loop fills one row per
            ' record, moving to the next record after each row.
            Me.grd.RowCount = rs.rowCount
            For i As Integer = 0 To rs.rowCount - 1
                Me.grd.SetRow(i, rs.fields(0), rs.fields(1), rs.fields(2), rs.fields(4), rs.fields(5), rs.fields(8))
                rs.MoveNext()
            Next
            Me.grd.AutoResizeColumns()
        Catch ex As Exception
            EchoError(-1, ex.Message, Me.Text)
        End Try
    End Sub

    Private Sub frmDm_RepCaseLog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ShowGridLog()
    End Sub

    Public Function ShowAndReturn(ByVal rcId As String) As DialogResult
        Me.m_sRcId = rcId
        ShowAndReturn = MyBase.ShowDialog()

    End Function
End Class
