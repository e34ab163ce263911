' Keeps an ordered list of sort entries, each a field of type T plus a descending flag, with
' zero-based read access, append, removal by position and clearing. Entries stay in the order they
' were added until one is removed by position.
Namespace ESDm
Public Class BoOrderBys(Of T)
    Private m_list As New List(Of BoOrderBy)

    Public ReadOnly Property count() As Integer
        Get
            Return m_list.Count
        End Get
    End Property

    Default Public ReadOnly Property item(ByVal idxBaseZero As Integer) As BoOrderBy
        Get
            Return m_list(idxBaseZero)
        End Get
    End Property

    Public Sub Clear()
        m_list.Clear()
    End Sub

    ''' <summary>
    ''' isDesc defaults to False, so Add(fld) records an ascending entry; adding the same field
    ''' twice keeps both entries.
    ''' </summary>
    Public Sub Add(ByVal orderByFld As T, Optional ByVal isDesc As Boolean = False)
        m_list.Add(New BoOrderBy(orderByFld, isDesc))
    End Sub

    Public Sub Remove(ByVal idxBaseZero As Integer)
        m_list.RemoveAt(idxBaseZero)
    End Sub

    Public Structure BoOrderBy
        Public orderByFld As T
        Public isDesc As Boolean
        Public Sub New(ByVal orderByFld As T, ByVal isDesc As Boolean)
            Me.orderByFld = orderByFld
            Me.isDesc = isDesc
        End Sub
    End Structure
End Class
End Namespace
