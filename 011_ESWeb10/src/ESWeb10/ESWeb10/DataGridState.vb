Namespace ESWeb10.ESWeb10
    ''' <summary>
    ''' The pages' DataGrid as web.config's tagMapping gives it (no page names it): Mono 6.8's DataGrid saves its control
    ''' style at slot 9 of its view state and its data-source columns at slot 10, but reads slot 9 back as the columns, so a
    ''' styled grid fails on every post-back (paging, sorting, a button beside it). The columns go where Mono reads them;
    ''' the grid's style is set again by the page's code.
    ''' </summary>
    Public Class DataGridState
        Inherits DataGrid

        Protected Overrides Function SaveViewState() As Object
            Dim state() As Object = CType(MyBase.SaveViewState(), Object())
            If state IsNot Nothing AndAlso state.Length > 10 AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
                state(9) = state(10)
                state(10) = Nothing
            End If
            Return state
        End Function
    End Class
End Namespace
