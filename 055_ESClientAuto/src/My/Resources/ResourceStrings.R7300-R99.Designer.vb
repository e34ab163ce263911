Namespace My.Resources

    Partial Friend Class ResourceStrings

        Friend Shared ReadOnly Property R7300() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R7300", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R7301() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R7301", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R7302() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R7302", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R7303() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R7303", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R7304() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R7304", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R74() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R74", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R8() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R8", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R8302() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R8302", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9105() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9105", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9106() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9106", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9600() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9600", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9601() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9601", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9602() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9602", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9603() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9603", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9604() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9604", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9605() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9605", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9606() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9606", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9607() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9607", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9608() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9608", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9609() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9609", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9610() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9610", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R9611() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R9611", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R98() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R98", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property R99() As String
            Get
                Return Global.ESClientAuto.My.Resources.ResourceStrings.ResourceManager.GetString("R99", Global.ESClientAuto.My.Resources.ResourceStrings.resourceCulture)
            End Get
        End Property
    End Class
End Namespace
