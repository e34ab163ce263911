' Generic base collection for business objects that keeps items in a list and, when enabled at
' construction, two hashtables mapping each item's Key (through IBoHasKey) and Name (through
' IBoHasName) to its list index. Add appends and records the new index directly, while Insert,
' Remove, RemoveByKey and ChangeIndex change positions and then rebuild both maps with
' m_refreshHash so indexes stay in step. The lookup flags are fixed in the constructors, so they
' are already set when items are added. The List property hands out the inner list itself, and
' changes made through it do not update the maps.
Namespace Global.ESDm
Public MustInherit Class Bos(Of T)
    Inherits Bo

    Protected m_bCanFindByKey As Boolean = False
    Protected m_bCanFindByName As Boolean = False
    Protected m_oList As New List(Of T)    'VB khong tu dong lam viec nay cho ta
    Private m_hashByKey As New Hashtable
    Private m_hashByName As New Hashtable

    Public Sub New(Optional canFindbyKey As Boolean = False, Optional canFindByName As Boolean = False)
        m_bCanFindByKey = canFindbyKey
        m_bCanFindByName = canFindByName
    End Sub

    Public Sub New(ByVal connState As CESTypeConnState, _
               Optional ByVal id As String = "", _
               Optional canFindByKey As Boolean = False, Optional canFindByName As Boolean = False)

        MyBase.New(connState, id)
        m_bCanFindByKey = canFindByKey
        m_bCanFindByName = canFindByName
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_oList.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal idxBaseZero As Integer) As T
        Get
            Return m_oList(idxBaseZero)
        End Get
    End Property

    ''' <summary>
    ''' Returns False when key lookup is disabled instead of throwing as FindByKey does.
    ''' </summary>
    Public ReadOnly Property ContainsKey(ByVal key As Object) As Boolean
        Get
            Return m_bCanFindByKey AndAlso m_hashByKey.Contains(key)
        End Get
    End Property

    Public ReadOnly Property List As List(Of T)
        Get
            Return m_oList
        End Get
    End Property

    ''' <summary>
    ''' Reads the stored list index for key and returns the item there. An unknown key returns
    ''' Nothing (the default of T) and leaves index as the caller passed it; a disabled key lookup
    ''' throws.
    ''' </summary>
    Public Function FindByKey(ByVal key As Object, Optional ByRef index As Integer = -1) As T
        If Not m_bCanFindByKey Then Throw New Exception(ResourceExternal.LoadResString("R1055"))

        If Not m_hashByKey.Contains(key) Then
            Return Nothing
        End If

        Dim idx As Integer = CInt(m_hashByKey.Item(key))
        index = idx
        Return m_oList.Item(idx)
    End Function

    Public Function FindByName(ByVal name As Object, Optional ByRef index As Integer = -1) As T
        If Not m_bCanFindByName Then Throw New Exception(ResourceExternal.LoadResString("R1056"))

        If Not m_hashByName.Contains(name) Then
            Return Nothing
        End If

        Dim idx As Integer = CInt(m_hashByName.Item(name))
        index = idx
        Return m_oList(idx)
    End Function

    Public Sub Add(ByVal o As T)
        If Me.m_bCanFindByKey Then
            ' The index recorded is m_oList.Count before the append, which is where the item will
            ' land: with 3 items it maps to 3. A duplicate key makes Hashtable.Add throw before
            ' anything is stored, and an item that is not IBoHasKey fails the cast.
            m_hashByKey.Add(CType(o, IBoHasKey).Key, m_oList.Count)
        End If

        If Me.m_bCanFindByName Then
            ' If the name is a duplicate or the cast fails, the key entry added just above is
            ' removed before rethrowing, so a failed Add leaves both maps and the list as they
            ' were.
            Try
                m_hashByName.Add(CType(o, IBoHasName).Name, m_oList.Count)
            Catch
                If Me.m_bCanFindByKey Then
                    m_hashByKey.Remove(CType(o, IBoHasKey).Key)
                End If
                Throw
            End Try
        End If
        ' Appended only after both maps accepted the item, so a stored index never points past the
        ' list.
        m_oList.Add(o)
    End Sub

    Public Sub Insert(ByVal o As T, ByVal idxBasedZero As Integer)
        ' Every item at or after the insert point shifts up by one, so the maps are rebuilt in
        ' full instead of patched.
        m_oList.Insert(idxBasedZero, o)

        'Thiết lập lại hastables
        Call Me.m_refreshHash()
    End Sub


    Public Sub Remove(ByVal idxBaseZero As Integer)
        Dim obj As T = m_oList(idxBaseZero)

        If Me.m_bCanFindByKey Then
            m_hashByKey.Remove(CType(obj, IBoHasKey).Key)
        End If

        If Me.m_bCanFindByName Then
            m_hashByName.Remove(CType(obj, IBoHasName).Name)
        End If

        m_oList.RemoveAt(idxBaseZero)

        'Thiết lập lại hastables
        Call Me.m_refreshHash()
    End Sub
    ''' <summary>
    ''' Does nothing for an unknown key and throws if key lookup is disabled; the rebuild afterwards
    ''' drops the removed item's entries and renumbers the items that followed it.
    ''' </summary>
    Public Sub RemoveByKey(ByVal key As Object)
        Dim idx As Integer

        If Not m_bCanFindByKey Then Throw New Exception(ResourceExternal.LoadResString("R1055"))

        If Not m_hashByKey.Contains(key) Then
            Exit Sub
        End If

        idx = CInt(m_hashByKey.Item(key))

        m_oList.RemoveAt(idx)

        'Thiết lập lại hastables
        Call Me.m_refreshHash()
    End Sub

    Public Sub Clear()
        m_oList.Clear()
        If Me.m_bCanFindByKey Then
            m_hashByKey.Clear()
        End If
        If Me.m_bCanFindByName Then
            m_hashByName.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Moves the item with the given key by moveStep positions, negative toward the front. Example:
    ''' five items, the item at index 1, moveStep 2 gives idxNew 3; it is removed and reinserted at
    ''' 3, so the items formerly at 2 and 3 each move down one. A target outside 0 to Count-1, an
    ''' unknown key or a disabled key lookup all throw, are recorded as error 10009 and give False.
    ''' </summary>
    Public Function ChangeIndex(ByVal key As Object, ByVal moveStep As Integer) As Boolean
        Dim idx As Integer = -1
        Try
            Me.m_err.Reset()

            ' An empty list counts as success even when the key is absent.
            If Me.List Is Nothing OrElse Me.List.Count = 0 Then Return True

            Dim o As T = Me.FindByKey(key, idx)
            Dim idxNew As Integer = idx + moveStep
            If idxNew < 0 OrElse idxNew >= Me.List.Count Then
                Throw New ArgumentOutOfRangeException("moveStep")
            End If
            Me.List.RemoveAt(idx)
            Me.List.Insert(idxNew, o)
            Dim minIdx As Integer = Math.Min(idx, idxNew)
            Dim maxIdx As Integer = Math.Max(idx, idxNew)

            Call Me.m_refreshHash()

            Return True
        Catch ex As Exception
            Me.m_err.SetError(10009, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Clears the enabled maps and re-adds each item's key and name with its current position; a
    ''' duplicate key or name throws out of the rebuild.
    ''' </summary>
    Private Sub m_refreshHash()
        If Me.m_bCanFindByKey Then m_hashByKey.Clear()
        If Me.m_bCanFindByName Then m_hashByName.Clear()
        Dim i As Integer = 0
        Dim o As T
        For Each o In m_oList
            If Me.m_bCanFindByKey Then
                m_hashByKey.Add(CType(o, IBoHasKey).Key, i)
            End If

            If Me.m_bCanFindByName Then
                m_hashByName.Add(CType(o, IBoHasName).Name, i)
            End If

            i += 1
        Next
    End Sub
End Class
End Namespace
