Option Strict On
Option Explicit On

Namespace ESWeb10.ESWeb10
Partial Public Class ProcStateTree1
End Class
End Namespace
