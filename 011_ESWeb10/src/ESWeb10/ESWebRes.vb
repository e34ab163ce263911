' The res properties the pages read (the login's log line among them) whose accessors in 021's res pieces read their
' key through an absent decoder (those copies stand under DUPLICATE_COPY): each looks its own name up, as the
' generated accessor's other members do.
Namespace ESWeb10.Resources
    Partial Public Class res
        Public Shared ReadOnly Property S00090() As String
            Get
                Return ResourceManager.GetString("S00090", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00091() As String
            Get
                Return ResourceManager.GetString("S00091", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00092() As String
            Get
                Return ResourceManager.GetString("S00092", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00147() As String
            Get
                Return ResourceManager.GetString("S00147", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00285() As String
            Get
                Return ResourceManager.GetString("S00285", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00286() As String
            Get
                Return ResourceManager.GetString("S00286", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00287() As String
            Get
                Return ResourceManager.GetString("S00287", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00289() As String
            Get
                Return ResourceManager.GetString("S00289", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00290() As String
            Get
                Return ResourceManager.GetString("S00290", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00308() As String
            Get
                Return ResourceManager.GetString("S00308", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00313() As String
            Get
                Return ResourceManager.GetString("S00313", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00402() As String
            Get
                Return ResourceManager.GetString("S00402", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00572() As String
            Get
                Return ResourceManager.GetString("S00572", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00636() As String
            Get
                Return ResourceManager.GetString("S00636", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00637() As String
            Get
                Return ResourceManager.GetString("S00637", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00641() As String
            Get
                Return ResourceManager.GetString("S00641", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S00643() As String
            Get
                Return ResourceManager.GetString("S00643", resourceCulture)
            End Get
        End Property
        Public Shared ReadOnly Property S24588() As String
            Get
                Return ResourceManager.GetString("S24588", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
