''' <summary>
''' Keeps an ordered list of items and, when enabled at construction, two hash tables that map each
''' item's key and each item's name to its zero-based position in that list, so a lookup by key or
''' name returns the item without scanning. Add appends the item and records its new position
''' directly. Insert, Remove, RemoveByKey and ChangeIndex change the list first and then rebuild
''' both tables from scratch, because every later position shifts. Items must implement the key or
''' name interface whenever the matching lookup is enabled, since the cast happens on every add and
''' every rebuild.
''' </summary>
Public MustInherit Class Bos(Of T)
    Inherits Bo

    Protected m_bCanFindByKey As Boolean = False
    Protected m_bCanFindByName As Boolean = False
    Protected m_oList As New List(Of T)
    ''' <summary>
    ''' Maps an item's key to its index in m_oList and is filled only when lookup by key is enabled;
    ''' a duplicate key makes Hashtable.Add throw.
    ''' </summary>
    Private m_hKey As New Hashtable
    Private m_hName As New Hashtable

    Public Sub New(Optional ByVal canFindByKey As Boolean = False, _
                   Optional ByVal canFindByName As Boolean = False)

        m_bCanFindByKey = canFindByKey
        m_bCanFindByName = canFindByName
    End Sub

    Public Sub New(ByVal connState As CESTypeConnState, _
                   Optional ByVal otherDb As String = "", _
                   Optional ByVal canFindByKey As Boolean = False, _
                   Optional ByVal canFindByName As Boolean = False)

        MyBase.New(connState, otherDb)
        m_bCanFindByKey = canFindByKey
        m_bCanFindByName = canFindByName
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_oList.Count()
        End Get
    End Property

    Public ReadOnly Property Item(ByVal idxBaseZero As Integer) As T
        Get
            Return m_oList.Item(idxBaseZero)
        End Get
    End Property

    Public ReadOnly Property ContainsKey(ByVal key As Object) As Boolean
        Get
            Return (m_bCanFindByKey AndAlso m_hKey.Contains(key))
        End Get
    End Property

    Public ReadOnly Property List() As List(Of T)
        Get
            Return m_oList
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the key is absent and leaves index untouched in that case; otherwise
    ''' index receives the stored position, so the third item added gives 2.
    ''' </summary>
    Public Function FindByKey(ByVal key As Object, Optional ByRef index As Integer = -1) As T
        If (m_bCanFindByKey = False) Then
            Throw New Exception(ResourceExternal.LoadResString("R1055"))
        End If
        If Not m_hKey.Contains(key) Then
            Return Nothing
        End If
        Dim nIdx As Integer
        nIdx = m_hKey.Item(key)
        index = nIdx
        Return m_oList.Item(nIdx)
    End Function

    Public Function FindByName(ByVal name As Object, Optional ByRef index As Integer = -1) As T
        If (m_bCanFindByName = False) Then
            Throw New Exception(ResourceExternal.LoadResString("R1056"))
        End If

        If Not m_hName.Contains(name) Then
            Return Nothing
        End If

        Dim nIdx As Integer
        nIdx = m_hName.Item(name)
        index = nIdx
        Return m_oList.Item(nIdx)
    End Function

    Public Sub Add(ByVal o As T)
        If (m_bCanFindByKey) Then
            ' The new item's position equals the count before it is appended: with three items
            ' already held, its key maps to 3.
            m_hKey.Add(DirectCast(o, IBoHasKey).Key, m_oList.Count())
        End If

        If (m_bCanFindByName) Then
            Try
                m_hName.Add(DirectCast(o, IBoHasName).Name, m_oList.Count())
            Catch
                If (m_bCanFindByKey) Then
                    m_hKey.Remove(DirectCast(o, IBoHasKey).Key)
                End If
                Throw
            End Try
        End If

        m_oList.Add(o)
    End Sub

    Public Sub Insert(ByVal o As T, ByVal idxBasedZero As Integer)
        m_oList.Insert(idxBasedZero, o)
        ' Inserting shifts every later item up by one, so the stored positions are rebuilt rather
        ' than patched.
        RefreshIndexInHash()
    End Sub

    Public Sub Remove(ByVal idxBaseZero As Integer)
        Dim o As T
        o = m_oList.Item(idxBaseZero)
        If (m_bCanFindByKey) Then
            m_hKey.Remove(DirectCast(o, IBoHasKey).Key)
        End If
        If (m_bCanFindByName) Then
            m_hName.Remove(DirectCast(o, IBoHasName).Name)
        End If
        m_oList.RemoveAt(idxBaseZero)
        RefreshIndexInHash()
    End Sub

    Public Sub RemoveByKey(ByVal key As Object)
        If (m_bCanFindByKey = False) Then
            Throw New Exception(ResourceExternal.LoadResString("R1055"))
        End If
        If Not m_hKey.Contains(key) Then
            Return
        End If
        ' The entry leaves the tables through the rebuild that follows, not through an explicit
        ' Remove.
        Dim idxBasedZero As Integer = m_hKey.Item(key)

        m_oList.RemoveAt(idxBasedZero)
        RefreshIndexInHash()
    End Sub

    Public Sub Clear()
        m_oList.Clear()
        If (m_bCanFindByKey) Then
            m_hKey.Clear()
        End If
        If (m_bCanFindByName) Then
            m_hName.Clear()
        End If
    End Sub

    ' 2007/06/05
    ' 如果按key找到对象，则移动moveStep步,前或后移动
    Public Function ChangeIndex(ByVal key As Object, ByVal moveStep As Integer) As Boolean

        Try
            Me.m_err.Reset()

            If ((Me.List Is Nothing) OrElse (Me.List.Count = 0)) Then
                Return True
            End If

            Dim idx As Integer
            Dim o As T
            ' FindByKey throws when key lookup is disabled, and the Catch below turns that into a
            ' False result with the error recorded.
            o = Me.FindByKey(key, idx)
            If Not m_hKey.Contains(key) Then
                Return False
            End If
            Dim idxNew As Integer
            idxNew = idx + moveStep
            ' With three items, moving the item at 2 by +1 gives 3, which is out of range, so the
            ' list is left unchanged and False is returned.
            If idxNew < 0 OrElse idxNew >= Me.List.Count Then
                Return False
            End If

            ' Because the item is removed before it is inserted, idxNew is applied to the
            ' shortened list and still lands in the intended final place: moving item 0 of [a,b,c]
            ' by +2 gives [b,c,a].
            Me.List.RemoveAt(idx)
            Me.List.Insert(idxNew, o)

            Dim idx1 As Integer
            Dim idx2 As Integer
            idx1 = Math.Min(idx, idxNew)
            idx2 = Math.Max(idx, idxNew)
            Me.RefreshIndexInHash()
            Return True
        Catch ex As Exception
            m_err.SetError(ESCESystemErrors.ES_NOTANY, ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Walks the list in order so that each stored value is again the item's current position, not
    ''' a stale one.
    ''' </summary>
    Private Sub RefreshIndexInHash()
        If (m_bCanFindByKey) Then
            m_hKey.Clear()
        End If
        If (m_bCanFindByName) Then
            m_hName.Clear()
        End If
        ' --- bugs here:
        '
        ' 2006/1/14, m_list.Item(i) is a record, not a index
        '
        ' --- solve method
        ' i, create then add in order;
        ' ii,create hash table(everytime)

        Dim i As Integer
        Dim o As T

        i = 0
        For Each o In Me.m_oList
            If (m_bCanFindByKey) Then
                m_hKey.Add(DirectCast(o, IBoHasKey).Key, i)
            End If

            If (m_bCanFindByName) Then
                m_hName.Add(DirectCast(o, IBoHasName).Name, i)
            End If
            i = i + 1
        Next

    End Sub
End Class
