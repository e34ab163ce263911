Namespace ObtaTor
    ''' <summary>
    ''' The session the dialogs work in, as the add-in hands it over (the facade's Init): its connection, gModule's.
    ''' </summary>
    Public Module AppState
        Public Property ConnState As CESTypeConnState
            Get
                Return g_newConnState
            End Get
            Set(value As CESTypeConnState)
                g_newConnState = value
            End Set
        End Property
    End Module
End Namespace
