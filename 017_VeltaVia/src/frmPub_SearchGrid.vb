' A one-row pick-list dialog that shows a caller's DataTable; OK raises OkHandler with the grid
' itself, so subscribers read the chosen row before the dialog closes.
Imports System.Windows.Forms
Public Class frmPub_SearchGrid

    Public Event OkHandler(ByVal Grid As Ocx11.MyGrid)

    Public Sub SetHeader(ByVal headerName As String)
        Me.Text = headerName
    End Sub

    Public Sub SetDataSource(ByVal dt As DataTable)
        Me.Grid.SetDataSource(dt, "", "", SortOrder.None, Nothing)
    End Sub
    ''' <summary>
    ''' Same as the one-argument overload, but hiddenCols is handed through unchanged to the grid.
    ''' </summary>
    Public Sub SetDataSource(ByVal dt As DataTable, ByVal hiddenCols As String)
        Me.Grid.SetDataSource(dt, hiddenCols, "", SortOrder.None, Nothing)
    End Sub

    Private Sub frmPub_SearchGrid_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Keeps the selection to one row for OkHandler subscribers.
        Me.Grid.MultiSelect = False

        Me.uo_Search.Grid = Grid
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' RaiseEvent runs the handlers synchronously, so they finish before Close.
        RaiseEvent OkHandler(Grid)
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancel closes without raising OkHandler, so subscribers get nothing.
        Me.Close()
    End Sub

    Private Sub Grid_CellDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.CellDoubleClick
        ' A double-click on a row takes the OK path, so it also raises OkHandler and closes the dialog.
        If e.RowIndex < 0 Then Return
        btnOk_Click(Me.btnOk, New System.EventArgs)
    End Sub
End Class
