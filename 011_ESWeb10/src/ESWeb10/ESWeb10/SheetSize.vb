' Plain holders for a sheet's number and for its rows and columns, each with an index and a size
' value.
Namespace ESWeb10.ESWeb10

Friend Class SheetRow
    Public rowIndex As Integer
    Public rowHeight As Double
End Class

Friend Class SheetCol
    Public colIndex As Integer
    Public colHeight As Double
End Class

Friend Class SheetSize
    Public SheetNo As Integer
    Public Rows As List(Of SheetRow)
    Public Columns As List(Of SheetCol)
End Class

End Namespace
