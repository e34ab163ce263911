Namespace ESWeb10.ESWeb10
    Partial Public Class left_begin_nfs
        Inherits ESBasePage

    End Class
End Namespace
