''' <summary>
''' Column header of a MyGrid with FilteringEnabled: a drop-down button at the right of the header
''' lists (全部), (自定义...) and the column's distinct values. The choice becomes this column's part
''' of the BindingSource filter, joined with the other columns' parts by AND; (自定义...) opens
''' frm_CustomFilter. Alt+Down on a cell of the column opens the list too (MyGrid_KeyDown).
''' </summary>
Public Class DataGridViewAutoFilterColumnHeaderCell
    Inherits DataGridViewColumnHeaderCell

    Private Const FILTER_ALL As String = "(全部)"
    Private Const FILTER_CUSTOM As String = "(自定义...)"
    Private Const BUTTON_WIDTH As Integer = 16

    ''' <summary>
    ''' This column's part of the filter, e.g. "Convert([Name], 'System.String') = 'ab'", or "".
    ''' </summary>
    Private m_sFilter As String = ""
    ''' <summary>
    ''' Conditions XML of the last custom filter, handed back to frm_CustomFilter.
    ''' </summary>
    Private m_sConds As String = ""
    Private m_bDropDownListBoxClicked As Boolean
    Private WithEvents m_oListBox As ListBox

    Public Sub New()
    End Sub

    Public Sub New(oldHeaderCell As DataGridViewColumnHeaderCell)
        Me.ContextMenuStrip = oldHeaderCell.ContextMenuStrip
        Me.ErrorText = oldHeaderCell.ErrorText
        Me.Tag = oldHeaderCell.Tag
        Me.ToolTipText = oldHeaderCell.ToolTipText
        Me.Value = oldHeaderCell.Value
        Me.ValueType = oldHeaderCell.ValueType
        If oldHeaderCell.HasStyle Then Me.Style = oldHeaderCell.Style
    End Sub

    ''' <summary>
    ''' True when the last mouse press on this header hit the drop-down button; MyGrid then skips
    ''' sorting for that click.
    ''' </summary>
    Public ReadOnly Property DropDownListBoxClicked() As Boolean
        Get
            Return m_bDropDownListBoxClicked
        End Get
    End Property

    Private Function ButtonBounds(cellBounds As Rectangle) As Rectangle
        Return New Rectangle(cellBounds.Right - BUTTON_WIDTH - 2, cellBounds.Top + (cellBounds.Height - BUTTON_WIDTH) \ 2, BUTTON_WIDTH, BUTTON_WIDTH)
    End Function

    Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer,
            dataGridViewElementState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String,
            cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, dataGridViewElementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        If (paintParts And DataGridViewPaintParts.ContentBackground) <> 0 AndAlso cellBounds.Width > BUTTON_WIDTH * 2 Then
            ControlPaint.DrawComboButton(graphics, ButtonBounds(cellBounds), CType(IIf(m_sFilter = "", ButtonState.Normal, ButtonState.Checked), ButtonState))
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As DataGridViewCellMouseEventArgs)
        Dim cellBounds As Rectangle = DataGridView.GetCellDisplayRectangle(ColumnIndex, -1, False)
        Dim btn As Rectangle = ButtonBounds(New Rectangle(0, 0, cellBounds.Width, cellBounds.Height))
        m_bDropDownListBoxClicked = e.Button = MouseButtons.Left AndAlso btn.Contains(e.X, e.Y)
        If m_bDropDownListBoxClicked Then ShowDropDownList()
        MyBase.OnMouseDown(e)
    End Sub

    ''' <summary>
    ''' Shows the list under the header, on the grid, with the current choice selected. A click or
    ''' Enter applies the selected entry; Escape or leaving the list closes it unchanged.
    ''' </summary>
    Public Sub ShowDropDownList()
        Dim grid As DataGridView = DataGridView
        Dim bs As BindingSource = TryCast(grid.DataSource, BindingSource)
        If bs Is Nothing Then Return
        HideDropDownList()
        m_oListBox = New ListBox()
        m_oListBox.Items.Add(FILTER_ALL)
        m_oListBox.Items.Add(FILTER_CUSTOM)
        m_oListBox.Items.AddRange(DistinctValues(bs).ToArray())
        m_oListBox.SelectedIndex = 0
        Dim rc As Rectangle = grid.GetCellDisplayRectangle(ColumnIndex, -1, False)
        m_oListBox.SetBounds(rc.Left, rc.Bottom, Math.Max(rc.Width, 120),
            Math.Min(m_oListBox.ItemHeight * (m_oListBox.Items.Count + 1), Math.Max(grid.ClientSize.Height - rc.Bottom, 60)))
        grid.Controls.Add(m_oListBox)
        m_oListBox.BringToFront()
        m_oListBox.Focus()
    End Sub

    Private Sub HideDropDownList()
        If m_oListBox Is Nothing Then Return
        Dim lst As ListBox = m_oListBox
        m_oListBox = Nothing
        If lst.Parent IsNot Nothing Then lst.Parent.Controls.Remove(lst)
        lst.Dispose()
        If DataGridView IsNot Nothing Then DataGridView.Focus()
    End Sub

    ''' <summary>
    ''' The column's values as text, sorted, from every row of the underlying table, so values that
    ''' the current filter hides can be chosen again. Null values are not listed.
    ''' </summary>
    Private Function DistinctValues(bs As BindingSource) As List(Of String)
        Dim values As New List(Of String)
        Dim view As DataView = TryCast(bs.List, DataView)
        Dim fld As String = OwningColumn.DataPropertyName
        If view Is Nothing OrElse Not view.Table.Columns.Contains(fld) Then Return values
        For Each row As DataRow In view.Table.Rows
            If row.RowState = DataRowState.Deleted OrElse IsDBNull(row(fld)) Then Continue For
            Dim s As String = row(fld).ToString
            If Not values.Contains(s) Then values.Add(s)
        Next
        values.Sort()
        Return values
    End Function

    Private Sub m_oListBox_MouseClick(sender As Object, e As MouseEventArgs) Handles m_oListBox.MouseClick
        ApplySelected()
    End Sub

    Private Sub m_oListBox_KeyDown(sender As Object, e As KeyEventArgs) Handles m_oListBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ApplySelected()
        ElseIf e.KeyCode = Keys.Escape Then
            HideDropDownList()
        End If
    End Sub

    Private Sub m_oListBox_LostFocus(sender As Object, e As EventArgs) Handles m_oListBox.LostFocus
        HideDropDownList()
    End Sub

    Private Sub ApplySelected()
        If m_oListBox Is Nothing OrElse m_oListBox.SelectedItem Is Nothing Then Return
        Dim choice As String = m_oListBox.SelectedItem.ToString
        Dim fld As String = OwningColumn.DataPropertyName
        HideDropDownList()
        If choice = FILTER_ALL Then
            m_sFilter = ""
            m_sConds = ""
        ElseIf choice = FILTER_CUSTOM Then
            Dim filters As String = ""
            Using frm As New frm_CustomFilter()
                If frm.ShowAndReturn(OwningColumn.HeaderText, fld, m_sConds, filters, OwningColumn.ValueType) <> DialogResult.OK Then Return
            End Using
            m_sFilter = filters
        Else
            m_sFilter = String.Format("Convert([{0}], 'System.String') = '{1}'", fld, choice.Replace("'", "''"))
            m_sConds = ""
        End If
        ApplyFilter()
    End Sub

    ''' <summary>
    ''' Joins the filter parts of every auto-filter header of the grid into the BindingSource filter.
    ''' </summary>
    Private Sub ApplyFilter()
        Dim grid As DataGridView = DataGridView
        Dim parts As New List(Of String)
        For Each col As DataGridViewColumn In grid.Columns
            Dim cell As DataGridViewAutoFilterColumnHeaderCell = TryCast(col.HeaderCell, DataGridViewAutoFilterColumnHeaderCell)
            If cell IsNot Nothing AndAlso cell.m_sFilter <> "" Then parts.Add(cell.m_sFilter)
        Next
        CType(grid.DataSource, BindingSource).Filter = String.Join(" AND ", parts.ToArray())
        grid.Invalidate()
    End Sub

    Public Overrides Function Clone() As Object
        Dim cell As DataGridViewAutoFilterColumnHeaderCell = CType(MyBase.Clone(), DataGridViewAutoFilterColumnHeaderCell)
        cell.m_sFilter = m_sFilter
        cell.m_sConds = m_sConds
        Return cell
    End Function
End Class
