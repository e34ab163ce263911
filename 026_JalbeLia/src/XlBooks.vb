''' <summary>
''' Keeps open XlBook objects in a VB Collection keyed by each book's FullName, so Add throws for a
''' second book with the same full name. Item and Clear record failures in ErrNumber and
''' ErrDescription instead of throwing, and Item then returns Nothing. Remove ignores missing keys,
''' and Exists returns False for an empty set. ChgKey re-keys a book by removing it, setting its
''' FullName to the new key (which also updates its FileName) and adding it again. Enumeration
''' follows insertion order, so a re-keyed book moves to the end.
''' </summary>
Friend Class XlBooks
    Implements System.Collections.IEnumerable

    Private m_iErrNumber As Integer
    Private m_sErrDesc As String
    Private m_oSet As New Collection 'replaces the ES_isCollection

    Public ReadOnly Property ErrNumber() As Integer
        Get

            ErrNumber = m_iErrNumber
        End Get
    End Property

    Public ReadOnly Property ErrDescription() As String
        Get

            ErrDescription = m_sErrDesc
        End Get
    End Property

    Public Function Count() As Integer
        Return m_oSet.Count
    End Function

    '加入subEs2Xls之中，因为subEs2Xls中将逐步消除关闭外Excel的文件工作
    Public Sub Remove(ByVal index) 'extern.m_fCloseXlWb
        On Error Resume Next
        m_oSet.Remove(index)
    End Sub

    Public Function Item(ByVal index) As XlBook
        On Error GoTo Error_Handler
        Item = m_oSet.Item(index)
        Exit Function

Error_Handler:
        Item = Nothing
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description

    End Function

    Public Function Exists(ByVal index) As Boolean
        On Error Resume Next
        If m_oSet.Count = 0 Then Exit Function
        Return m_oSet.Contains(index.ToString())
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_oSet.GetEnumerator()
    End Function

    'called by subEs2Xls only
    Public Sub Add(ByRef newBook As XlBook) 'Extern.m_GetBook
        m_oSet.Add(newBook, newBook.FullName, Nothing, Nothing)
    End Sub

    Public Sub Clear() 'extern.m_fRecoverMouse, Extern.m_fRestoreArrange
        On Error GoTo Error_Handler
        Dim i As Integer
        Dim iCnt As Integer
        iCnt = m_oSet.Count
        For i = iCnt To 1 Step -1
            m_oSet.Remove(i)
        Next
        Exit Sub

Error_Handler:
        m_iErrNumber = Err.Number
        m_sErrDesc = Err.Description

    End Sub

    Public Sub ChgKey(ByVal oldKey As String, ByVal newKey As String)
        If oldKey = newKey Then Exit Sub
        Dim oItem As XlBook
        oItem = m_oSet.Item(oldKey)
        If Not oItem Is Nothing Then
            Remove(oldKey)
            oItem.FullName = newKey
            Add(oItem)
        End If
    End Sub

End Class
