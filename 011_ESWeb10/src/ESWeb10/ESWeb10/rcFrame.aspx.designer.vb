Option Strict On
Option Explicit On


Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_rcFrame
End Class
End Namespace
