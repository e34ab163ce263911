''' <summary>
''' The add-in's list and set helpers: document management's PubFunc (ESDm), under the name the add-in's files call.
''' </summary>
Public Class PubFunc
    Inherits ESDm.PubFunc
End Class
