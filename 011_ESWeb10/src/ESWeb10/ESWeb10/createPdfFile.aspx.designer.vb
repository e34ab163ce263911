Option Strict On
Option Explicit On


Namespace ESWeb10.ESWeb10
Partial Public Class createPdfFile

End Class
End Namespace
