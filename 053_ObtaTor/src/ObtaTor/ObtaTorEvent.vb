Namespace ObtaTor
    ''' <summary>
    ''' The questions the dialogs ask the add-in that hosts them (ObtaTorEventCatch answers them): each handler writes
    ''' its answer into the ByRef argument.
    ''' </summary>
    Public Class ObtaTorEvent
        Public Shared Event ReLogin()
        Public Shared Event OpenCellSelector(ByRef ans As String)
        Public Shared Event IsSupportPaperSize(ByVal paperNo As Integer, ByRef ans As Boolean)
        Public Shared Event EnableExcel(ByVal enable As Boolean, ByRef ans As Boolean)

        Public Shared Sub RaiseEventEnableExcel(ByVal enable As Boolean, ByRef ans As Boolean)
            RaiseEvent EnableExcel(enable, ans)
        End Sub
    End Class
End Namespace
