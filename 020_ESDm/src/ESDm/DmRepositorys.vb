' Collection of DmRepository objects with key lookup on and name lookup off, filled from the
' ES_DMREPOSITORY table. Both loaders clear the collection, read rows ordered by REPOSITORY_ID,
' build one DmRepository per row with this object's connection state and add it. They return True
' on success, an empty result included, and False after recording an error in m_err.
Imports CLDBCommon
Namespace ESDm
Public Class DmRepositorys
    Inherits Bos(Of DmRepository)

    Public Sub New()
        ' True enables key lookup, so Add casts every repository to IBoHasKey and needs each key
        ' to be distinct.
        MyBase.New(True)
    End Sub

    Public Sub New(ByVal connState As CESTypeConnState, _
                   Optional ByVal id As String = "")
        MyBase.New(connState, id, True)
    End Sub

    Public Function GetAll() As Boolean
        Dim repo As DmRepository
        Dim rs As IESRecordset
        Dim params As New cESParams()

        m_err.Reset()

        Try
            ' Cleared before querying so old contents never mix with new rows; a failure partway
            ' through keeps the rows added so far.
            Me.Clear()

            rs = m_oDba.SelectTable("ES_DMREPOSITORY", , params, "REPOSITORY_ID")

            ' Returns False when the status check on m_oDba fails, before rs is read.
            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString()) Then Return False

            If rs.eof Then Return True

            Do While Not rs.eof
                repo = New DmRepository(m_oConnState)
                repo.SetPropFromRs(rs)
                Me.Add(repo)

                rs.MoveNext()
            Loop

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            ' COM errors are recorded with their own number and text; any other exception is
            ' recorded under this method's error code.
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmRepositorysFnGetAll, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Loads only repositories that have an ES_DMMANAGE row for userId, joining the tables on
    ''' REPOSITORY_ID, with userId bound to the single ? parameter. If the same repository and user
    ''' pair appears twice, the duplicate key makes Add throw and the call returns False.
    ''' </summary>
    Public Function GetAllCanManage(ByVal userId As Integer) As Boolean
        Dim repo As DmRepository
        Dim rs As IESRecordset
        Dim sql As String
        Dim params As New cESParams()

        m_err.Reset()

        Try
            Me.Clear()

            params.SetInt(0, "USER_ID", userId)
            sql = ""
            sql = "SELECT A.* "
            sql = sql & " FROM ES_DMREPOSITORY A, ES_DMMANAGE B"
            sql = sql & " WHERE B.USER_ID = ? AND A.REPOSITORY_ID = B.REPOSITORY_ID"
            sql = sql & " ORDER BY A.REPOSITORY_ID"
            rs = m_oDba.ExecQuery(sql, params)

            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString()) Then Return False

            If rs.eof Then Return True

            Do While Not rs.eof
                repo = New DmRepository(m_oConnState)
                repo.SetPropFromRs(rs)
                Me.Add(repo)

                rs.MoveNext()
            Loop

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmRepositorysFnGetAllCanManage, ex.Message)
        End Try

        Return False
    End Function

End Class
End Namespace
