' Converts a recordset to a DataTable through TransData.TransRs and binds it to a MyGrid with
' hidden columns and a sort order.
Imports Ocx11
Imports CLDBCommon
Imports VeltaVia.DefaultValue

Public Class ShowData
    Friend Shared Sub SetDataSource(ByVal g As MyGrid, ByVal rs As CLDBCommon.IESRecordset,
     Optional ByVal hiddenCols As String = "",
     Optional ByVal sortName As String = "",
     Optional ByVal sortType As System.Windows.Forms.SortOrder = System.Windows.Forms.SortOrder.None)

        Dim tmpStr As String = String.Empty
        Dim dt As DataTable

        dt = TransData.TransRs(rs, "", Nothing, 0, 0)

        tmpStr = tmpStr & ESPASS & Now
        g.SetDataSource(dt, hiddenCols, sortName, sortType, Nothing)
        tmpStr = tmpStr & "@" & Now

        dt = Nothing
    End Sub

    Friend Shared Function PageSize() As Integer
        ' Yields 0 when multi-page display is off, so a PageSize of 50 gives 0.
        PageSize = CInt(IIf(g_oUserOpt.MultiPage, g_oUserOpt.PageSize, 0))
    End Function
End Class
