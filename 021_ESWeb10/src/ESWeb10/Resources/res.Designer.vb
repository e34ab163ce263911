Namespace ESWeb10.Resources

    Partial Public Class res

        Public Shared ReadOnly Property S00179() As String
            Get
                Return ResourceManager.GetString("S00179", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00180() As String
            Get
                Return ResourceManager.GetString("S00180", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00181() As String
            Get
                Return ResourceManager.GetString("S00181", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00182() As String
            Get
                Return ResourceManager.GetString("S00182", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00183() As String
            Get
                Return ResourceManager.GetString("S00183", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00184() As String
            Get
                Return ResourceManager.GetString("S00184", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00185() As String
            Get
                Return ResourceManager.GetString("S00185", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00186() As String
            Get
                Return ResourceManager.GetString("S00186", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00187() As String
            Get
                Return ResourceManager.GetString("S00187", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00188() As String
            Get
                Return ResourceManager.GetString("S00188", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00189() As String
            Get
                Return ResourceManager.GetString("S00189", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00190() As String
            Get
                Return ResourceManager.GetString("S00190", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00191() As String
            Get
                Return ResourceManager.GetString("S00191", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00192() As String
            Get
                Return ResourceManager.GetString("S00192", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00193() As String
            Get
                Return ResourceManager.GetString("S00193", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00194() As String
            Get
                Return ResourceManager.GetString("S00194", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00195() As String
            Get
                Return ResourceManager.GetString("S00195", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00196() As String
            Get
                Return ResourceManager.GetString("S00196", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00197() As String
            Get
                Return ResourceManager.GetString("S00197", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00198() As String
            Get
                Return ResourceManager.GetString("S00198", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00199() As String
            Get
                Return ResourceManager.GetString("S00199", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00200() As String
            Get
                Return ResourceManager.GetString("S00200", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00201() As String
            Get
                Return ResourceManager.GetString("S00201", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00202() As String
            Get
                Return ResourceManager.GetString("S00202", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00203() As String
            Get
                Return ResourceManager.GetString("S00203", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00204() As String
            Get
                Return ResourceManager.GetString("S00204", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00205() As String
            Get
                Return ResourceManager.GetString("S00205", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00206() As String
            Get
                Return ResourceManager.GetString("S00206", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00207() As String
            Get
                Return ResourceManager.GetString("S00207", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00208() As String
            Get
                Return ResourceManager.GetString("S00208", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00209() As String
            Get
                Return ResourceManager.GetString("S00209", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00210() As String
            Get
                Return ResourceManager.GetString("S00210", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00211() As String
            Get
                Return ResourceManager.GetString("S00211", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00212() As String
            Get
                Return ResourceManager.GetString("S00212", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00213() As String
            Get
                Return ResourceManager.GetString("S00213", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00214() As String
            Get
                Return ResourceManager.GetString("S00214", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00215() As String
            Get
                Return ResourceManager.GetString("S00215", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00216() As String
            Get
                Return ResourceManager.GetString("S00216", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00217() As String
            Get
                Return ResourceManager.GetString("S00217", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00218() As String
            Get
                Return ResourceManager.GetString("S00218", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00219() As String
            Get
                Return ResourceManager.GetString("S00219", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00220() As String
            Get
                Return ResourceManager.GetString("S00220", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00221() As String
            Get
                Return ResourceManager.GetString("S00221", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00222() As String
            Get
                Return ResourceManager.GetString("S00222", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00223() As String
            Get
                Return ResourceManager.GetString("S00223", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00224() As String
            Get
                Return ResourceManager.GetString("S00224", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00225() As String
            Get
                Return ResourceManager.GetString("S00225", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00226() As String
            Get
                Return ResourceManager.GetString("S00226", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00227() As String
            Get
                Return ResourceManager.GetString("S00227", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00228() As String
            Get
                Return ResourceManager.GetString("S00228", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00229() As String
            Get
                Return ResourceManager.GetString("S00229", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00230() As String
            Get
                Return ResourceManager.GetString("S00230", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00231() As String
            Get
                Return ResourceManager.GetString("S00231", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00232() As String
            Get
                Return ResourceManager.GetString("S00232", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00233() As String
            Get
                Return ResourceManager.GetString("S00233", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00234() As String
            Get
                Return ResourceManager.GetString("S00234", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00235() As String
            Get
                Return ResourceManager.GetString("S00235", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00236() As String
            Get
                Return ResourceManager.GetString("S00236", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00246() As String
            Get
                Return ResourceManager.GetString("S00246", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00247() As String
            Get
                Return ResourceManager.GetString("S00247", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00248() As String
            Get
                Return ResourceManager.GetString("S00248", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00249() As String
            Get
                Return ResourceManager.GetString("S00249", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00250() As String
            Get
                Return ResourceManager.GetString("S00250", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00251() As String
            Get
                Return ResourceManager.GetString("S00251", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00252() As String
            Get
                Return ResourceManager.GetString("S00252", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00253() As String
            Get
                Return ResourceManager.GetString("S00253", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00254() As String
            Get
                Return ResourceManager.GetString("S00254", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00255() As String
            Get
                Return ResourceManager.GetString("S00255", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00256() As String
            Get
                Return ResourceManager.GetString("S00256", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00257() As String
            Get
                Return ResourceManager.GetString("S00257", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00258() As String
            Get
                Return ResourceManager.GetString("S00258", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00259() As String
            Get
                Return ResourceManager.GetString("S00259", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00260() As String
            Get
                Return ResourceManager.GetString("S00260", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00261() As String
            Get
                Return ResourceManager.GetString("S00261", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00262() As String
            Get
                Return ResourceManager.GetString("S00262", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00263() As String
            Get
                Return ResourceManager.GetString("S00263", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00264() As String
            Get
                Return ResourceManager.GetString("S00264", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00265() As String
            Get
                Return ResourceManager.GetString("S00265", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00266() As String
            Get
                Return ResourceManager.GetString("S00266", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00267() As String
            Get
                Return ResourceManager.GetString("S00267", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00268() As String
            Get
                Return ResourceManager.GetString("S00268", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00269() As String
            Get
                Return ResourceManager.GetString("S00269", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00270() As String
            Get
                Return ResourceManager.GetString("S00270", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00271() As String
            Get
                Return ResourceManager.GetString("S00271", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00272() As String
            Get
                Return ResourceManager.GetString("S00272", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00273() As String
            Get
                Return ResourceManager.GetString("S00273", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00274() As String
            Get
                Return ResourceManager.GetString("S00274", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00275() As String
            Get
                Return ResourceManager.GetString("S00275", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00276() As String
            Get
                Return ResourceManager.GetString("S00276", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00277() As String
            Get
                Return ResourceManager.GetString("S00277", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00278() As String
            Get
                Return ResourceManager.GetString("S00278", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
