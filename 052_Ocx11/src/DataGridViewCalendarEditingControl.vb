''' <summary>
''' Wraps a DateTimePicker in the grid's editing interface so a date cell is edited through a
''' short-format picker. The grid assigns the row index and grid reference, applies the cell style
''' through ApplyCellStyleToEditingControl, and reads the result back as Value.ToShortDateString.
''' Every change to the picker's value goes through OnValueChanged. OnValueChanged sets the changed
''' flag and marks the grid's current cell dirty, so the grid reference must be set before Value is
''' first assigned.
''' </summary>
Public Class DataGridViewCalendarEditingControl
    Inherits DateTimePicker
    Implements IDataGridViewEditingControl



    ''' <summary>
    ''' Grid that owns this editor; OnValueChanged uses it to mark the current cell dirty.
    ''' </summary>
    Private m_oDataGridViewControl As DataGridView

    ''' <summary>
    ''' Set on every value change and reported through EditingControlValueChanged, whose setter lets
    ''' the grid clear it again.
    ''' </summary>
    Private m_bValueIsChanged As Boolean = False

    Private m_iRowIndexNum As Integer


    Public Sub New()
        MyBase.Format = DateTimePickerFormat.Short

    End Sub


    Public Property EditingControlFormattedValue() As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            ' The text follows the current culture's short date pattern, which matches the
            ' picker's Short format and the cell's "d" style.
            Return Me.Value.ToShortDateString()
        End Get
        Set(ByVal value As Object)
            ' Only non-empty strings are considered; other values and empty text leave the picker
            ' unchanged.
            If TypeOf value Is [String] AndAlso Not String.IsNullOrEmpty(CType(value, String)) Then
                Dim dateString As String = CType(value, String)
                Dim newValue As DateTime = Me.Value
                ' If TryParse fails, the picker keeps its current date, so unreadable text is
                ' dropped without raising an error.
                If DateTime.TryParse(dateString, newValue) Then
                    Me.Value = newValue
                End If
            End If
        End Set
    End Property


    Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue

        Return Me.Value.ToShortDateString()

    End Function


    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl

        ' Only the font and the calendar colours are copied; the picker's own ForeColor and
        ' BackColor are not changed here.
        Me.Font = dataGridViewCellStyle.Font
        Me.CalendarForeColor = dataGridViewCellStyle.ForeColor
        Me.CalendarMonthBackground = dataGridViewCellStyle.BackColor
    End Sub


    Public Property EditingControlRowIndex() As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex

        Get
            Return m_iRowIndexNum
        End Get
        Set(ByVal value As Integer)
            m_iRowIndexNum = value
        End Set
    End Property


    ''' <summary>
    ''' Modifiers are masked off, so Shift or Ctrl with an arrow, Home, End or page key still goes
    ''' to the picker. Every other key is left to the grid.
    ''' </summary>
    Public Function EditingControlWantsInputKey(ByVal key As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey

        ' Let the DateTimePicker handle the keys listed.
        Select Case key And Keys.KeyCode

            Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, _
                Keys.Home, Keys.[End], Keys.PageDown, Keys.PageUp

                Return True

            Case Else
                Return False

        End Select
    End Function


    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit

        ' No preparation needs to be done.
    End Sub


    Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange

        Get
            Return False
        End Get
    End Property


    Public Property EditingControlDataGridView() As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView

        Get
            Return m_oDataGridViewControl
        End Get
        Set(ByVal value As DataGridView)
            m_oDataGridViewControl = value
        End Set
    End Property


    Public Property EditingControlValueChanged() As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return m_bValueIsChanged
        End Get
        Set(ByVal value As Boolean)
            m_bValueIsChanged = value
        End Set
    End Property


    Public ReadOnly Property EditingPanelCursor() As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property


    Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)

        ' Notify the DataGridView that the contents of the cell
        ' have changed.
        m_bValueIsChanged = True
        ' NotifyCurrentCellDirty tells the grid an edit is pending, so the new date is committed
        ' when editing ends. This dereferences the grid reference, which the calendar cell's
        ' InitializeEditingControl sets before its first Value assignment.
        Me.EditingControlDataGridView.NotifyCurrentCellDirty( _
            True)
        MyBase.OnValueChanged(eventargs)
    End Sub ' OnValueChanged
End Class
