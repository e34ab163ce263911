''' <summary>
''' Holds business objects in order and can look them up by key or by name; two small generic lists
''' hold filter entries and sort entries for a caller-chosen type T. BusinessObjectList keeps
''' m_oList as the ordered store, plus two Hashtables that map each key or name to that item's
''' zero-based position. Add appends one entry to each table, while Insert, Remove, RemoveByKey and
''' ChangeIndex move positions and therefore rebuild both tables from the list. When key or name
''' lookup is enabled in the constructor, every item must implement IBoHasKey or IBoHasName, or the
''' casts in Add and rebuidIndex fail.
''' </summary>
Public Class BoFilters(Of T)
    Private _filters As List(Of BoFilter)

    Public Sub New()
        _filters = New List(Of BoFilter)
    End Sub

    ''' <summary>
    ''' A structure, so Item returns a copy; changing the returned value does not alter the stored
    ''' filter.
    ''' </summary>
    Public Structure BoFilter
        Dim filterType As T
        Dim Value As Object

        Public Sub New(ByVal filterType As T, ByVal v As Object)
            Me.filterType = filterType
            Me.Value = v
        End Sub
    End Structure

    Public ReadOnly Property count() As Integer
        Get
            Return _filters.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal idxBaseZero As Integer) As BoFilter
        Get
            Return _filters(idxBaseZero)
        End Get
    End Property

    Public Sub Clear()
        _filters.Clear()
    End Sub

    ''' <summary>
    ''' Entries keep the order in which they were added, and duplicates are allowed.
    ''' </summary>
    Public Sub Add(ByVal filterType As T, ByVal v As Object)
        _filters.Add(New BoFilter(filterType, v))
    End Sub

    ''' <summary>
    ''' Removing shifts every later entry down by one position.
    ''' </summary>
    Public Sub Remove(ByVal idxBaseZero As Integer)
        _filters.RemoveAt(idxBaseZero)
    End Sub
End Class

Public Class BoOrderBys(Of T)
    Private _orderBys As List(Of BoOrderBy)

    Public Sub New()
        _orderBys = New List(Of BoOrderBy)
    End Sub

    ''' <summary>
    ''' Also a structure, so entries read through Item are copies and editing them leaves the list
    ''' unchanged.
    ''' </summary>
    Public Structure BoOrderBy
        Dim orderByFld As T
        Dim isDesc As Boolean

        Public Sub New(ByVal orderByFld As T, ByVal isDesc As Boolean)
            Me.orderByFld = orderByFld
            Me.isDesc = isDesc
        End Sub
    End Structure

    Public ReadOnly Property count() As Integer
        Get
            Return _orderBys.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal idxBaseZero As Integer) As BoOrderBy
        Get
            Return _orderBys.Item(idxBaseZero)
        End Get
    End Property

    Public Sub Clear()
        _orderBys.Clear()
    End Sub

    Public Sub Add(ByVal orderByFld As T, Optional ByVal isDesc As Boolean = False)
        _orderBys.Add(New BoOrderBy(orderByFld, isDesc))
    End Sub

    Public Sub Remove(ByVal idxBaseZero As Integer)
        _orderBys.RemoveAt(idxBaseZero)
    End Sub
End Class

Public MustInherit Class BusinessObjectList(Of T)
    Inherits BusinessObject

    ''' <summary>
    ''' Set only by the constructors; each flag decides whether the matching Hashtable is maintained
    ''' and whether the lookups by key or name are allowed.
    ''' </summary>
    Protected m_bCanFindByKey As Boolean = False
    Protected m_bCanFindByName As Boolean = False

    Protected m_oList As New List(Of T)
    ''' <summary>
    ''' Maps a key to its zero-based position in m_oList, so it must be rebuilt whenever an item
    ''' moves.
    ''' </summary>
    Private m_oKey2Idx As New Hashtable
    Private m_oName2Idx As New Hashtable

#Region "集合方法及属性"
    Public Sub New(Optional ByVal bCanFindByKey As Boolean = False, Optional ByVal bCanFindByName As Boolean = False)
        m_bCanFindByKey = bCanFindByKey
        m_bCanFindByName = bCanFindByName
    End Sub

    Public Sub New(ByVal connState As ESCore.CESTypeConnState, Optional ByVal otherDb As String = "", Optional ByVal bCanFindByKey As Boolean = False, Optional ByVal bCanFindByName As Boolean = False)
        MyBase.New(connState, otherDb)
        m_bCanFindByKey = bCanFindByKey
        m_bCanFindByName = bCanFindByName
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Count = m_oList.Count
        End Get
    End Property

    ''' <param name="idxBaseZero">基于0计算的索引下标</param>
    Default Public ReadOnly Property Item(ByVal idxBaseZero As Integer) As T
        Get
            Item = m_oList.Item(idxBaseZero)

        End Get
    End Property

    Public ReadOnly Property ContainsKey(ByVal key As Object) As Boolean
        Get
            ' Returns False instead of throwing when key lookup is disabled, unlike FindByKey.
            ContainsKey = m_bCanFindByKey AndAlso m_oKey2Idx.Contains(key)
        End Get
    End Property
    ''' <summary>
    ''' Exposes the underlying list itself; inserting or removing through it bypasses the lookup
    ''' tables, which stay stale until the next call that runs rebuidIndex.
    ''' </summary>
    Public ReadOnly Property List() As List(Of T)
        Get
            Return m_oList
        End Get
    End Property

    ''' <summary>
    ''' 通过关键字寻找集合里面的一个对象。
    ''' </summary>
    ''' <param name="key">关键字</param>
    ''' <param name="index">引用变量，返回索引号</param>
    Public Function FindByKey(ByVal key As Object, Optional ByRef index As Integer = -1) As T
        ' Throws when lookup by key was not enabled; a missing key returns Nothing, the default of
        ' T, and leaves index unchanged.
        If Not m_bCanFindByKey Then
            Throw New Exception(ResourceExternal.LoadResString("R1055"))
        End If
        If Not m_oKey2Idx.Contains(key) Then
            Return Nothing
        End If
        Dim iRealIndex As Integer = CInt(m_oKey2Idx.Item(key))
        index = iRealIndex
        Return m_oList.Item(iRealIndex)
    End Function
    ''' <summary>
    ''' 通过名称寻找集合里面的一个对象
    ''' </summary>
    ''' <param name="name">名称</param>
    ''' <param name="index">引用变量，返回索引号</param>
    Public Function FindByName(ByVal name As Object, Optional ByRef index As Integer = -1) As T
        If Not m_bCanFindByName Then
            Throw New Exception(ResourceExternal.LoadResString("R1056"))
        End If
        If Not m_oName2Idx.Contains(name) Then
            Return Nothing
        End If
        Dim iRealIndex As Integer = CInt(m_oName2Idx.Item(name))
        index = iRealIndex
        Return m_oList.Item(iRealIndex)
    End Function
    ''' <summary>
    ''' 添加一个新对象。注意：不能设置一个对象为集合的一个元素。
    ''' </summary>
    ''' <param name="o">对象</param>
    Public Sub Add(ByVal o As T)

        ' The position recorded is the current Count, which is where the item lands once appended;
        ' Hashtable.Add throws on a duplicate key before anything is changed.
        If m_bCanFindByKey Then
            m_oKey2Idx.Add(DirectCast(o, IBoHasKey).Key, m_oList.Count)
        End If
        If m_bCanFindByName Then
            Try
                m_oName2Idx.Add(DirectCast(o, IBoHasName).Name, m_oList.Count)
            Catch
                If m_bCanFindByKey Then
                    m_oKey2Idx.Remove(DirectCast(o, IBoHasKey).Key)
                End If
                Throw
            End Try
        End If

        m_oList.Add(o)
    End Sub

    ''' <summary>
    ''' Every item from idxBasedZero on moves one place, so the tables are rebuilt from scratch.
    ''' </summary>
    Public Sub Insert(ByVal o As T, ByVal idxBasedZero As Integer)
        m_oList.Insert(idxBasedZero, o)
        Call rebuidIndex()
    End Sub
    ''' <summary>
    ''' 删除一下指定索引号的对象
    ''' </summary>
    ''' <param name="idxBaseZero">基于0计算的索引下标</param>
    Public Sub Remove(ByVal idxBaseZero As Integer)
        ' The tables are rebuilt after the removal because every later item shifts down one
        ' position.
        Dim o As T = m_oList.Item(idxBaseZero)
        If m_bCanFindByKey Then
            m_oKey2Idx.Remove(CType(o, IBoHasKey).Key)
        End If
        If m_bCanFindByName Then
            m_oName2Idx.Remove(CType(o, IBoHasName).Name)
        End If
        m_oList.RemoveAt(idxBaseZero)

        Call rebuidIndex()
    End Sub
    ''' <summary>
    ''' 删除一个指定关键字的元素
    ''' </summary>
    ''' <param name="key">关键字</param>
    Public Sub RemoveByKey(ByVal key As Object)
        If Not m_bCanFindByKey Then
            Throw New Exception(ResourceExternal.LoadResString("R1055"))
        End If
        ' A key that is not present is ignored without error.
        If Not m_oKey2Idx.Contains(key) Then
            Return
        End If

        Dim iRealIndex As Integer = CInt(m_oKey2Idx.Item(key))
        m_oList.RemoveAt(iRealIndex)
        Call rebuidIndex()
    End Sub
    ''' <summary>
    ''' 清空集合里面的数据
    ''' </summary>
    Public Sub Clear()
        m_oList.Clear()
        If m_bCanFindByKey Then
            m_oKey2Idx.Clear()
        End If
        If m_bCanFindByName Then
            m_oName2Idx.Clear()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' 在列表中换到一个新位置
    ''' </summary>
    ''' <param name="moveStep">移动的步数。正数表示往后移动moveStep步，负数表示往前移动moveStep步</param>
    Public Function ChangeIndex(ByVal key As Object, ByVal moveStep As Integer) As Boolean
        Try
            m_err.Reset()
            ' An empty list counts as success with nothing moved.
            If Me.List Is Nothing OrElse Me.List.Count = 0 Then Return True
            '获取索引号
            Dim idx As Integer = -1
            ' Needs key lookup enabled; otherwise FindByKey throws and the call returns False with
            ' code 10009.
            Dim bo As T = Me.FindByKey(key, idx)
            '计算新的索引号
            Dim iNewIdx As Integer = idx + moveStep
            If iNewIdx < 0 OrElse iNewIdx >= Me.List.Count Then
                Throw New ArgumentOutOfRangeException("moveStep")
            End If
            '更改位置
            Me.List.RemoveAt(idx)
            Me.List.Insert(iNewIdx, bo)
            Dim iStart As Integer = System.Math.Min(idx, iNewIdx)
            Dim iEnd As Integer = System.Math.Max(idx, iNewIdx)
            '更新索引
            Call rebuidIndex()

            Return True
        Catch ex As Exception
            m_err.SetError(10009, ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 重建索引
    ''' </summary>
    Private Sub rebuidIndex()
        ' Both tables are emptied and refilled in list order, so afterwards every stored position
        ' equals the item's current index; the work grows with the length of the list.
        If m_bCanFindByKey Then
            m_oKey2Idx.Clear()
        End If
        If m_bCanFindByName Then
            m_oName2Idx.Clear()
        End If
        Dim i As Integer = 0
        Dim bo As T
        For Each bo In m_oList
            If m_bCanFindByKey Then
                m_oKey2Idx.Add(DirectCast(bo, IBoHasKey).Key, i)
            End If
            If m_bCanFindByName Then
                m_oName2Idx.Add(DirectCast(bo, IBoHasName).Name, i)
            End If
            i += 1
        Next
    End Sub

End Class
