Option Strict On
Option Explicit On


Namespace ESWeb10.ESWeb10
Partial Public Class RequestUrl_preSaveByXl
End Class
End Namespace
