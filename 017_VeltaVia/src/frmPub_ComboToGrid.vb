''' <summary>
''' A modal picker that lists a dictionary's pairs in a two-column grid and returns the chosen value
''' text. ShowAndReturn stores its arguments in fields before calling ShowDialog, because the Load
''' handler builds the grid from those fields. The OK handler, reached by button or double-click,
''' fills m_sReturnValue. ShowAndReturn then copies it to the caller's ByRef variable only when the
''' dialog result is OK.
''' </summary>
Public Class frmPub_ComboToGrid

    Public Event AfterGridLoad(ByVal grid As Ocx11.MyGrid)
    Private m_hValues As Dictionary(Of String, String)
    Private m_sHeaderName As String
    Private m_sColumnName As String
    Private m_sReturnValue As String
    Private m_bMultiSelect As Boolean
    Public Function ShowAndReturn(ByVal headerName As String, ByVal columnName As String, ByVal values As Dictionary(Of String, String), ByRef ReturnValue As String) As DialogResult
        m_hValues = values
        m_sHeaderName = headerName
        m_sColumnName = columnName
        Dim res As DialogResult = Me.ShowDialog()
        If res = Windows.Forms.DialogResult.OK Then
            ReturnValue = m_sReturnValue
        End If
        Return res
    End Function

    ''' <summary>
    ''' 可设置是否多选
    ''' </summary>
    ''' <param name="multiSelect">是否多选</param>
    Public Function ShowAndReturn(ByVal headerName As String, ByVal columnName As String, ByVal values As Dictionary(Of String, String), ByRef ReturnValue As String, multiSelect As Boolean) As DialogResult
        ' The flag must be stored before delegating, since InitGrid reads it when the form loads.
        m_bMultiSelect = multiSelect
        Return Me.ShowAndReturn(headerName, columnName, values, ReturnValue)
    End Function

    Private Sub frmPub_ComboToGrid_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text = m_sHeaderName
        InitGrid()
        ' With an empty dictionary OK stays disabled, which also blocks selection by double-click.
        If m_hValues.Count = 0 Then
            btnOk.Enabled = False
        End If
        RaiseEvent AfterGridLoad(Grd)
    End Sub

    Private Sub InitGrid()
        ' Column 0 holds the dictionary key at width 0, so it is hidden; column 1 shows the value
        ' that is returned.
        Grd.AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.TextBox, Ocx11.MyGrid.CESEnum_GridColDataType.Text, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)
        Grd.AddCol(m_sColumnName, 200, Ocx11.MyGrid.CESEnum_GridColEditStyle.TextBox, Ocx11.MyGrid.CESEnum_GridColDataType.Text, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal)

        Grd.MultiSelect = False
        uo_Search.Grid = Grd
        ' Rows are allocated up front so SetRow can fill indexes 0 to Count-1 in the dictionary's
        ' enumeration order.
        Me.Grd.RowCount = m_hValues.Count

        Dim iRow As Integer
        For Each value As KeyValuePair(Of String, String) In m_hValues
            Grd.SetRow(iRow, value.Key, value.Value)
            iRow += 1
        Next
        Grd.ChkMultiSelect = m_bMultiSelect
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        ' Close without setting DialogResult makes ShowDialog return Cancel, so the caller's
        ' ReturnValue is left unchanged.
        Me.Close()

    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        If m_bMultiSelect Then
            Dim iLen As Integer = Grd.Rows.Count
            For i As Integer = 0 To iLen - 1 Step 1
                If Grd.Checked(i) Then
                    ' Each checked row's column-1 text goes to PubFunc.AppItemToList with a comma
                    ' separator to build the result.
                    PubFunc.AppItemToList(Grd.Text(i, 1), m_sReturnValue, ",", False)
                End If
            Next
        Else
            ' In single-select mode, the current row's displayed value is returned, not its key.
            m_sReturnValue = Grd.Text(Grd.CurrentRowIndex, 1)
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Grd_CellDoubleClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grd.CellDoubleClick
        ' A header double-click gives RowIndex -1 and is ignored.
        If e.RowIndex < 0 OrElse Not btnOk.Enabled Then Return
        btnOk_Click(btnOk, New EventArgs())
    End Sub
End Class
