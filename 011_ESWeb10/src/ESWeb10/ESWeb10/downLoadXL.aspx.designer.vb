Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_downLoadXL
End Class
End Namespace
