''' <summary>
''' Column whose template is a DataGridViewCalendarCell, so new cells use the date editor. The
''' CellTemplate setter accepts Nothing or a DataGridViewCalendarCell or subtype; any other cell
''' type throws InvalidCastException.
''' </summary>
Public Class DataGridViewCalendarColumn
    Inherits DataGridViewColumn

    Public Sub New()
        MyBase.New(New DataGridViewCalendarCell)
    End Sub

    Public Overrides Property CellTemplate() As System.Windows.Forms.DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(ByVal value As System.Windows.Forms.DataGridViewCell)
            If value IsNot Nothing Then

                ' Ensure that the cell used for the template is a CalendarCell.
                If Not GetType(DataGridViewCalendarCell).IsAssignableFrom(value.GetType) Then
                    Throw New InvalidCastException("Must be a CalendarCell")
                End If
            End If
            MyBase.CellTemplate = value
        End Set


    End Property


End Class
