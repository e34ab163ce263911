''' <summary>
''' The dialogs' list and set helpers: document management's PubFunc (ESDm), under the name the dialogs' files call.
''' </summary>
Public Class PubFunc
    Inherits ESDm.PubFunc
    ''' <summary>The pick list's (frmRun_PopList) empty value as its tree shows it, and as its filter takes it.</summary>
    Public Const c_strNotExist As String = "【】"
    Public Const c_strNotExist2 As String = ""
End Class
