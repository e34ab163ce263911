Namespace ESWeb10.Resources
Partial Public Class res

    Public Shared ReadOnly Property S00559() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(8858), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00560() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(8874), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00561() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(8890), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00562() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(8906), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00563() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(8922), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00564() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(8938), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00565() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(8954), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00566() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(8970), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00567() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(8986), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00568() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9002), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00569() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9018), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00570() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9034), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00571() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9050), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00572() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9066), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00573() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9082), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00574() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9098), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00575() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9114), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00576() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9130), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00577() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9146), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00578() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9162), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00579() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9178), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00580() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9194), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00581() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9210), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00582() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9226), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00583() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9242), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00584() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9258), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00585() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9274), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00586() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9290), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00587() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9306), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00588() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9322), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00589() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9338), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00590() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9354), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00591() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9370), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00592() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9386), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00593() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9402), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00594() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9418), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00595() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9434), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00596() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9450), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00597() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9466), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00598() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9482), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00599() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9498), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00600() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9514), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00601() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9530), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00602() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9546), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00603() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9562), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00604() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9578), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00605() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9594), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00606() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9610), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00607() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9626), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00608() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9642), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00609() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9658), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00610() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9674), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00611() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9690), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00612() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9706), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00613() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9722), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00614() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9738), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00615() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9754), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00616() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9770), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00617() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9786), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00618() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9802), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00619() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9818), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00620() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9834), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00621() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9850), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00622() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9866), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00623() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9882), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00624() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9898), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00625() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9914), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00626() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9930), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00627() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9946), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00628() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9962), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00629() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9978), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00630() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(9994), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00631() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10010), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00632() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10026), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00633() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10042), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00634() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10058), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00635() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10074), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00636() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10090), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00637() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10106), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00638() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10122), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00639() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10138), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00640() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10154), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00641() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10170), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00642() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10186), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00643() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10202), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00644() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10218), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00645() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10234), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00646() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10250), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00647() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10266), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00648() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10282), resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property S00649() As String
        Get
            Return ResourceManager.GetString(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(10298), resourceCulture)
        End Get
    End Property

End Class
End Namespace
