''' <summary>
''' The dialogs' list and set helpers: document management's PubFunc (ESDm), under the name the dialogs' files call.
''' </summary>
Public Class PubFunc
    Inherits ESDm.PubFunc
End Class
