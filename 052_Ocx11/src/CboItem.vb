''' <summary>
''' Pairs a display text with any object, so a list can show the text while carrying the object; the
''' one-argument constructor uses the text as both.
''' </summary>
Public Class CboItem

    Sub New(ByVal text As String)
        Me.New(text, text)
    End Sub

    ''' <summary>
    ''' The item may be any object, including Nothing, and is stored as given.
    ''' </summary>
    Sub New(ByVal text As String, ByVal item As Object)
        m_sText = text
        m_oItem = item
    End Sub

    Private m_sText As String
    Public Property Text() As String
        Get
            Return Me.m_sText
        End Get
        Set(ByVal Value As String)
            Me.m_sText = Value
        End Set
    End Property

    Private m_oItem As Object
    Public Property Item() As Object
        Get
            Return Me.m_oItem
        End Get
        Set(ByVal Value As Object)
            Me.m_oItem = Value
        End Set
    End Property

    ''' <summary>The text a list shows when its DisplayMember names no member of CboItem (frmDgn_FldProp's "Name").</summary>
    Public Overrides Function ToString() As String
        Return m_sText
    End Function

End Class
