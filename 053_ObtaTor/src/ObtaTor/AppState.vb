Namespace ObtaTor
    ''' <summary>
    ''' The session the dialogs work in, as the add-in hands it over (CMControl.Connect): its connection.
    ''' </summary>
    Public Module AppState
        Public srp As CESTypeConnState
    End Module
End Namespace

Namespace ObtaTor
    ''' <summary>
    ''' The list and set helpers the dialogs call: document management's PubFunc (ESDm), under the name they use.
    ''' </summary>
    Public Class PubFunc
        Inherits ESDm.PubFunc
    End Class
End Namespace
