''' <summary>
''' Text cell whose editor is a DataGridViewPopButtonEditingControl, which the grid builds from
''' EditType. One shared editor instance, created by the first cell constructed, supplies the size
''' reported while a cell is in edit mode. Outside edit mode, or if reading that size throws, the
''' base text-cell measurement is used.
''' </summary>
Public Class DataGridViewPopButtonCell
    Inherits System.Windows.Forms.DataGridViewTextBoxCell

    Shared m_oEditControl As DataGridViewPopButtonEditingControl = Nothing

    Public Sub New()
        MyBase.New()
        ' Used only to report a size, and shared by all cells. The grid creates its own editor from EditType.
        If m_oEditControl Is Nothing Then m_oEditControl = New DataGridViewPopButtonEditingControl

    End Sub

    Public Overrides ReadOnly Property EditType() As System.Type
        Get
            Return GetType(DataGridViewPopButtonEditingControl)
        End Get
    End Property

    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle)
        ' On Mono nothing is done here; the editor reads the current cell's value itself in
        ' PrepareEditingControlForEdit.
        If Not GridConst.IsMono Then MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
    End Sub

    Protected Overrides Function GetPreferredSize(ByVal graphics As System.Drawing.Graphics, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal rowIndex As Integer, ByVal constraintSize As System.Drawing.Size) As System.Drawing.Size
        Try
            If Me.IsInEditMode Then
                Return m_oEditControl.Size
            End If
            Return MyBase.GetPreferredSize(graphics, cellStyle, rowIndex, constraintSize)
        Catch
            Return MyBase.GetPreferredSize(graphics, cellStyle, rowIndex, constraintSize)
        End Try
    End Function
End Class
