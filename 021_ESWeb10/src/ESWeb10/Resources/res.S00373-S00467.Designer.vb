Namespace ESWeb10.Resources
Partial Public Class res

    Public Shared ReadOnly Property S00373() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(5946), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00374() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(5962), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00375() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(5978), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00376() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(5994), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00377() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6010), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00378() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6026), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00379() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6042), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00380() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6058), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00381() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6074), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00382() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6090), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00383() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6106), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00384() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6122), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00388() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6138), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00390() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6154), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00391() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6170), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00392() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6186), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00393() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6202), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00394() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6218), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00395() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6234), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00396() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6250), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00397() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6266), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00398() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6282), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00399() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6298), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00400() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6314), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00401() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6330), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00402() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6346), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00403() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6362), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00404() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6378), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00405() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6394), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00406() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6410), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00407() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6426), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00408() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6442), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00409() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6458), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00410() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6474), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00411() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6490), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00412() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6506), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00413() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6522), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00414() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6538), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00415() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6554), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00416() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6570), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00417() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6586), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00418() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6602), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00419() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6618), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00420() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6634), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00421() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6650), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00422() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6666), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00423() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6682), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00424() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6698), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00425() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6714), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00426() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6730), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00427() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6746), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00428() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6762), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00429() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6778), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00430() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6794), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00431() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6810), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00432() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6826), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00433() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6842), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00434() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6858), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00435() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6874), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00436() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6890), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00437() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6906), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00438() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6922), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00439() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6938), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00440() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6954), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00441() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6970), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00442() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(6986), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00443() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7002), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00444() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7018), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00445() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7034), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00446() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7050), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00447() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7066), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00448() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7082), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00449() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7098), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00450() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7114), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00451() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7130), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00452() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7146), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00453() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7162), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00454() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7178), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00455() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7194), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00456() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7210), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00457() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7226), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00458() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7242), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00459() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7258), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00460() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7274), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00461() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7290), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00462() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7306), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00463() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7322), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00464() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7338), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00465() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7354), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00466() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7370), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00467() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(7386), resourceCulture)
        End Get
    End Property
End Class
End Namespace
