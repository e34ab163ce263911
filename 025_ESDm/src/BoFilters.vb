' Two generic lists, one of filter conditions and one of sort fields, each keyed by a
' caller-chosen type T. Callers Add entries, read them by zero-based index through the default
' Item property, and Remove or Clear them. The lists store the pairs in insertion order and
' interpret none of them.
Imports CLDBCommon

Public Class BoFilters(Of T)

    ''' <summary>
    ''' Pairs a filter kind with its value; v is Object, so each kind may carry a value of any type.
    ''' </summary>
    Public Structure BoFilter
        Public filterType As T
        Public v As Object
        Public Sub New(ByVal filterType As T, ByVal v As Object)
            Me.filterType = filterType
            Me.v = v
        End Sub
    End Structure


    '---------------------------------------
    Private m_oList As List(Of BoFilter)

    Public Sub New()
        m_oList = New List(Of BoFilter)
    End Sub


    Public ReadOnly Property count As Integer
        Get
            Return (m_oList.Count)
        End Get
    End Property

    ''' <summary>
    ''' The index is zero-based, and an index outside 0 to count - 1 makes List raise
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal idxBaseZero As Integer) As BoFilter
        Get
            Return (m_oList.Item(idxBaseZero))
        End Get
    End Property

    Public Sub Clear()
        m_oList.Clear()
    End Sub

    Public Sub Add(ByVal filterType As T, ByVal v As Object)
        m_oList.Add(New BoFilter(filterType, v))
    End Sub

    ''' <summary>
    ''' Removal shifts later entries down by one, so indexes read earlier no longer point at the
    ''' same entries.
    ''' </summary>
    Public Sub Remove(ByVal idxBaseZero As Integer)
        m_oList.RemoveAt(idxBaseZero)
    End Sub

End Class

Public Class BoOrderBys(Of T)

    ''' <summary>
    ''' A sort field plus its direction, where isDesc False means ascending.
    ''' </summary>
    Public Structure BoOrderBy
        Public orderByFld As T
        Public isDesc As Boolean
        Public Sub New(ByVal orderByFld As T, ByVal isDesc As Boolean)
            Me.orderByFld = orderByFld
            Me.isDesc = isDesc
        End Sub
    End Structure


    '---------------------------------------
    Private m_oList As List(Of BoOrderBy)

    Public Sub New()
        m_oList = New List(Of BoOrderBy)
    End Sub


    Public ReadOnly Property count As Integer
        Get
            Return (m_oList.Count)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal idxBaseZero As Integer) As BoOrderBy
        Get
            Return (m_oList.Item(idxBaseZero))
        End Get
    End Property

    Public Sub Clear()
        m_oList.Clear()
    End Sub

    ''' <summary>
    ''' isDesc defaults to False, so Add(fld) alone requests ascending order.
    ''' </summary>
    Public Sub Add(ByVal orderByFld As T, Optional ByVal isDesc As Boolean = False)
        m_oList.Add(New BoOrderBy(orderByFld, isDesc))
    End Sub

    Public Sub Remove(ByVal idxBaseZero As Integer)
        m_oList.RemoveAt(idxBaseZero)
    End Sub

End Class
