Public Class DataGridViewCalendarCell
    Inherits DataGridViewTextBoxCell

    Public Sub New()
 
        ' The "d" short-date pattern matches the picker's Short format, so the grid shows and
        ' edits the same date text.
        Me.Style.Format = "d"

    End Sub


    '绑定空间是时间控件
    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle)


        ' Set the value of the editing control to the current cell value.
        If Not GridConst.IsMono Then MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        ' The cast holds because the grid builds its editing control from EditType.
        Dim ctl As DataGridViewCalendarEditingControl = CType(DataGridView.EditingControl, DataGridViewCalendarEditingControl)
        ' Mono hands the grid to the editor only after this call; setting Value below already needs it.
        ctl.EditingControlDataGridView = DataGridView
        If Convert.ToString(Me.Value) = "" Then
            ctl.Value = CDate(Me.DefaultNewRowValue)
        Else
            ctl.Value = CDate(Me.Value)
        End If

    End Sub

    '显示时间控件类型
    Public Overrides ReadOnly Property EditType() As System.Type

        Get
            Return GetType(DataGridViewCalendarEditingControl)
        End Get
    End Property


    '值类型为日期
    Public Overrides ReadOnly Property ValueType() As System.Type
        Get
            Return GetType(DateTime)
        End Get
    End Property


    '默认时间
    Public Overrides ReadOnly Property DefaultNewRowValue() As Object
        Get
            ' New rows start with the current date and time; only the date part is shown.
            Return DateTime.Now
        End Get
    End Property

End Class
