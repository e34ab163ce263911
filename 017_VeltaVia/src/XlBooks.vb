' Keyed store of XlBook objects with each book's FullName as its key, so one collection can be
' looked up by index or by path, enumerated, and re-keyed when a book's path changes. Item and
' Clear catch run-time errors and save their number and text in ErrNumber and ErrDescription
' rather than raising them. Text comparison mode makes the equality check in ChgKey
' case-insensitive.
Option Compare Text

Friend Class XlBooks
    Implements System.Collections.IEnumerable

    Private m_oSet As New Collection
    Private m_iErrNumber As Integer
    Private m_sErrDesc As String

    Public ReadOnly Property ErrNumber() As Integer
        Get
            Return m_iErrNumber
        End Get
    End Property

    Public ReadOnly Property ErrDescription() As String
        Get
            Return m_sErrDesc
        End Get
    End Property

    Public Function Count() As Integer
        Return m_oSet.Count
    End Function

    Public Sub Remove(ByVal index As Object)
        ' A missing index or key is ignored rather than raised.
        On Error Resume Next
        m_oSet.Remove(index)
    End Sub

    Public Function Item(ByVal index As Object) As XlBook
        ' On failure Item returns Nothing and records the error instead of raising it.
        On Error GoTo L0
        Return CType(m_oSet.Item(index), XlBook)
L0:
        Item = Nothing
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
    End Function

    Public Function Exists(ByVal index As Object) As Boolean
        On Error Resume Next
        ' An empty set returns the default False without a lookup.
        If m_oSet.Count = 0 Then Exit Function
        Exists = m_oSet.Contains(index.ToString)
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_oSet.GetEnumerator
    End Function

    Public Sub Add(ByRef newBook As XlBook)
        ' A second book with the same FullName raises an error here, because Add does not catch
        ' errors.
        m_oSet.Add(newBook, newBook.FullName)
    End Sub

    Public Sub Clear()
        On Error GoTo L0
        Dim i As Integer, cnt As Integer
        cnt = m_oSet.Count

        ' Removes from the end so removing an item never shifts the positions still to be removed.
        For i = cnt To 1 Step -1
            m_oSet.Remove(i)
        Next
        Exit Sub
L0:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description
    End Sub

    Public Sub ChgKey(ByVal oldKey As String, ByVal newKey As String)
        ' 相同则返回
        If (oldKey = newKey) Then Exit Sub
        ' Reads m_oSet directly, so a missing oldKey raises an error instead of yielding Nothing.
        Dim xlBk As XlBook = CType(m_oSet.Item(oldKey), XlBook)
        If xlBk IsNot Nothing Then
            ' 更换Key
            Me.Remove(oldKey)
            xlBk.FullName = newKey
            Me.Add(xlBk)
        End If
    End Sub
End Class
