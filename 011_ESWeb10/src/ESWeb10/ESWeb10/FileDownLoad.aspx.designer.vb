Namespace ESWeb10.ESWeb10
Partial Public Class FileDownLoad
End Class
End Namespace
