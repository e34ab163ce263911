' Converts an IESRecordset into a DataTable and binds it to a MyGrid with optional sorting, and
' reports the page size from the application's paging settings.
Imports CLDBCommon
Imports System.Data
Imports CLDBCommon.Utility
Imports ESCore3.SerialNumber
Imports ESCore3.ESXL
Imports CLDBCommon.TransData
Imports ESCore3.Class4ESCore
Imports ESPrinter3
Imports Ocx11

Namespace ObtaTor
Public Class ShowData
    Inherits Object

    Friend Shared Sub BindRecordset(ByVal grid As MyGrid, ByVal rs As IESRecordset, Optional ByVal ColName As String = "", Optional ByVal IsAsc As String = "", Optional ByVal SortOrder As SortOrder = SortOrder.None)
        Dim reRecordset As System.Data.DataTable
        Dim MyMsg As String = String.Empty
        reRecordset = TransData.TransRs(rs)
        MyMsg &= vbCrLf & Now()
        ' Column name, direction and SortOrder pass straight through to the grid.
        grid.SetDataSource(reRecordset, ColName, IsAsc, SortOrder, Nothing, True)
        MyMsg &= vbCrLf & Now()
        reRecordset = Nothing

    End Sub
    Friend Shared Function GetPageSize() As Integer
        ' Yields 0 when multi-page paging is off, otherwise the configured page size.
        Dim PageSize As Integer = IIf(AppState.PagingSettings.MultiPage, AppState.PagingSettings.PageSize, 0)
        Return PageSize

    End Function
End Class
End Namespace
