' Page class whose behaviour comes entirely from ESBasePage.
Namespace ESWeb10.ESWeb10
Public Class preHead
    Inherits ESBasePage

End Class
End Namespace
