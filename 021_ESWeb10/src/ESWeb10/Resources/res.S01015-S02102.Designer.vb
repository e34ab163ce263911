Option Strict Off
Option Explicit On

Namespace ESWeb10.Resources
    Partial Public Class res

#Region "Private Fields"


#End Region

#Region "Public Shared Properties"


        Public Shared ReadOnly Property S01015() As String
            Get
                Return ResourceManager.GetString("S01015", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01016() As String
            Get
                Return ResourceManager.GetString("S01016", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01017() As String
            Get
                Return ResourceManager.GetString("S01017", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01018() As String
            Get
                Return ResourceManager.GetString("S01018", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01019() As String
            Get
                Return ResourceManager.GetString("S01019", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01020() As String
            Get
                Return ResourceManager.GetString("S01020", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01021() As String
            Get
                Return ResourceManager.GetString("S01021", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01022() As String
            Get
                Return ResourceManager.GetString("S01022", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01023() As String
            Get
                Return ResourceManager.GetString("S01023", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01024() As String
            Get
                Return ResourceManager.GetString("S01024", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01025() As String
            Get
                Return ResourceManager.GetString("S01025", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01026() As String
            Get
                Return ResourceManager.GetString("S01026", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01027() As String
            Get
                Return ResourceManager.GetString("S01027", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01028() As String
            Get
                Return ResourceManager.GetString("S01028", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01029() As String
            Get
                Return ResourceManager.GetString("S01029", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01030() As String
            Get
                Return ResourceManager.GetString("S01030", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01031() As String
            Get
                Return ResourceManager.GetString("S01031", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01032() As String
            Get
                Return ResourceManager.GetString("S01032", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01033() As String
            Get
                Return ResourceManager.GetString("S01033", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01034() As String
            Get
                Return ResourceManager.GetString("S01034", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01035() As String
            Get
                Return ResourceManager.GetString("S01035", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01036() As String
            Get
                Return ResourceManager.GetString("S01036", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01037() As String
            Get
                Return ResourceManager.GetString("S01037", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01038() As String
            Get
                Return ResourceManager.GetString("S01038", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01039() As String
            Get
                Return ResourceManager.GetString("S01039", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01040() As String
            Get
                Return ResourceManager.GetString("S01040", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01041() As String
            Get
                Return ResourceManager.GetString("S01041", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01042() As String
            Get
                Return ResourceManager.GetString("S01042", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01043() As String
            Get
                Return ResourceManager.GetString("S01043", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01044() As String
            Get
                Return ResourceManager.GetString("S01044", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01045() As String
            Get
                Return ResourceManager.GetString("S01045", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01046() As String
            Get
                Return ResourceManager.GetString("S01046", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01047() As String
            Get
                Return ResourceManager.GetString("S01047", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01048() As String
            Get
                Return ResourceManager.GetString("S01048", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01049() As String
            Get
                Return ResourceManager.GetString("S01049", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01050() As String
            Get
                Return ResourceManager.GetString("S01050", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01051() As String
            Get
                Return ResourceManager.GetString("S01051", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01052() As String
            Get
                Return ResourceManager.GetString("S01052", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01053() As String
            Get
                Return ResourceManager.GetString("S01053", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01054() As String
            Get
                Return ResourceManager.GetString("S01054", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01055() As String
            Get
                Return ResourceManager.GetString("S01055", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01056() As String
            Get
                Return ResourceManager.GetString("S01056", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01057() As String
            Get
                Return ResourceManager.GetString("S01057", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01058() As String
            Get
                Return ResourceManager.GetString("S01058", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01059() As String
            Get
                Return ResourceManager.GetString("S01059", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01060() As String
            Get
                Return ResourceManager.GetString("S01060", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01061() As String
            Get
                Return ResourceManager.GetString("S01061", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01062() As String
            Get
                Return ResourceManager.GetString("S01062", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01063() As String
            Get
                Return ResourceManager.GetString("S01063", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01064() As String
            Get
                Return ResourceManager.GetString("S01064", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01065() As String
            Get
                Return ResourceManager.GetString("S01065", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01066() As String
            Get
                Return ResourceManager.GetString("S01066", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01067() As String
            Get
                Return ResourceManager.GetString("S01067", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01068() As String
            Get
                Return ResourceManager.GetString("S01068", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01069() As String
            Get
                Return ResourceManager.GetString("S01069", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01070() As String
            Get
                Return ResourceManager.GetString("S01070", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01071() As String
            Get
                Return ResourceManager.GetString("S01071", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01072() As String
            Get
                Return ResourceManager.GetString("S01072", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01073() As String
            Get
                Return ResourceManager.GetString("S01073", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01074() As String
            Get
                Return ResourceManager.GetString("S01074", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01075() As String
            Get
                Return ResourceManager.GetString("S01075", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01076() As String
            Get
                Return ResourceManager.GetString("S01076", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01077() As String
            Get
                Return ResourceManager.GetString("S01077", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01078() As String
            Get
                Return ResourceManager.GetString("S01078", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01079() As String
            Get
                Return ResourceManager.GetString("S01079", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01080() As String
            Get
                Return ResourceManager.GetString("S01080", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01081() As String
            Get
                Return ResourceManager.GetString("S01081", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01082() As String
            Get
                Return ResourceManager.GetString("S01082", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01083() As String
            Get
                Return ResourceManager.GetString("S01083", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01085() As String
            Get
                Return ResourceManager.GetString("S01085", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01086() As String
            Get
                Return ResourceManager.GetString("S01086", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01087() As String
            Get
                Return ResourceManager.GetString("S01087", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01088() As String
            Get
                Return ResourceManager.GetString("S01088", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01089() As String
            Get
                Return ResourceManager.GetString("S01089", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01090() As String
            Get
                Return ResourceManager.GetString("S01090", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01091() As String
            Get
                Return ResourceManager.GetString("S01091", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01092() As String
            Get
                Return ResourceManager.GetString("S01092", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01093() As String
            Get
                Return ResourceManager.GetString("S01093", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01094() As String
            Get
                Return ResourceManager.GetString("S01094", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01095() As String
            Get
                Return ResourceManager.GetString("S01095", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01096() As String
            Get
                Return ResourceManager.GetString("S01096", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S01097() As String
            Get
                Return ResourceManager.GetString("S01097", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S02001() As String
            Get
                Return ResourceManager.GetString("S02001", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S02002() As String
            Get
                Return ResourceManager.GetString("S02002", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S02003() As String
            Get
                Return ResourceManager.GetString("S02003", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S02004() As String
            Get
                Return ResourceManager.GetString("S02004", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S02005() As String
            Get
                Return ResourceManager.GetString("S02005", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S02006() As String
            Get
                Return ResourceManager.GetString("S02006", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S02100() As String
            Get
                Return ResourceManager.GetString("S02100", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S02101() As String
            Get
                Return ResourceManager.GetString("S02101", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S02102() As String
            Get
                Return ResourceManager.GetString("S02102", resourceCulture)
            End Get
        End Property

#End Region

    End Class
End Namespace
