' Holds an ordered list of filter entries, each pairing a filter kind or field of type T with a
' value, with zero-based read access, append, removal by position and clearing. It only stores the
' pairs; nothing here applies them to data.
Namespace ESDm
Public Class BoFilters(Of T)
    Private m_list As New List(Of BoFilter)

    Public ReadOnly Property count() As Integer
        Get
            Return m_list.Count
        End Get
    End Property

    Default Public ReadOnly Property item(ByVal idxBaseZero As Integer) As BoFilter
        Get
            Return m_list(idxBaseZero)
        End Get
    End Property

    Public Sub Clear()
        m_list.Clear()
    End Sub
    ''' <summary>
    ''' Duplicates are kept, and nothing checks that the value suits the filter kind.
    ''' </summary>
    Public Sub Add(ByVal filterType As T, ByVal v As Object)
        m_list.Add(New BoFilter(filterType, v))
    End Sub

    Public Sub Remove(ByVal idxBaseZero As Integer)
        m_list.RemoveAt(idxBaseZero)
    End Sub

    Public Structure BoFilter
        Public filterType As T
        Public v As Object
        Public Sub New(ByVal filterType As T, ByVal v As Object)
            Me.filterType = filterType
            Me.v = v
        End Sub
    End Structure
End Class
End Namespace
