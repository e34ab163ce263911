Option Strict On
Option Explicit On


Namespace ESWeb10.ESWeb10
Partial Public Class commitValue

End Class
End Namespace
