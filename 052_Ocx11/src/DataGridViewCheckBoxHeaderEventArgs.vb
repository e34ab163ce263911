''' <summary>
''' Carries the result of a header check-box click: CheckState is the state after the toggle and
''' ColumnIndex is the clicked column. ChangedRows starts empty and is not filled by the header
''' cell's click handler.
''' </summary>
Public Class DataGridViewCheckBoxHeaderEventArgs
    Inherits EventArgs

    Private m_bCheckedState As Boolean = False

    Private m_iColumnIndex As Integer = 0

    Private m_sChangedRows As String = ""



    Public Property CheckState() As Boolean
        Get
            Return m_bCheckedState
        End Get
        Set(ByVal value As Boolean)
            m_bCheckedState = value
        End Set

    End Property


    Public Property ColumnIndex() As Integer
        Get
            Return m_iColumnIndex
        End Get
        Set(ByVal value As Integer)
            m_iColumnIndex = value
        End Set
    End Property

    Public Property ChangedRows() As String
        Get
            Return m_sChangedRows
        End Get
        Set(ByVal value As String)
            m_sChangedRows = value
        End Set
    End Property

End Class
