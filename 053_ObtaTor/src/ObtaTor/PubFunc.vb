Namespace ObtaTor
    ''' <summary>
    ''' The list and set helpers the dialogs call: document management's PubFunc (ESDm), under the name they use.
    ''' </summary>
    Public Class PubFunc
        Inherits ESDm.PubFunc
    End Class
End Namespace
