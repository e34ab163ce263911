' Collection of DmRepository items loaded from ES_DMREPOSITORY. Each loader resets the error,
' clears the collection, runs one query on the inherited accessor and adds one item per row, built
' with the same connection state and filled by SetPropFromRs. GetAll returns every repository
' ordered by REPOSITORY_ID, and GetAllCanManage returns only those linked to a user through
' ES_DMMANAGE. On failure both return False with the error set.
Imports CLDBCommon

Public Class DmRepositorys
	Inherits Bos(Of DmRepository)


	Public Sub New()
		MyBase.New

	End Sub

	Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
		MyBase.New(connState, otherDb)
	End Sub

	Public Function GetAll() As Boolean
		m_err.Reset()

		Try
			' Clearing first keeps repeated calls from duplicating items and leaves the collection
			' empty when no rows come back.
			Clear()

			Dim item As DmRepository
			Dim rs As IESRecordset
			Dim params As New cESParams()

			' The fourth argument orders the rows by REPOSITORY_ID.
			rs = m_oDba.SelectTable("ES_DMREPOSITORY", "*", params, "REPOSITORY_ID")
			If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then
				Return False
			End If

			If rs.eof Then
				Return True
			End If
			Do While Not rs.eof
				item = New DmRepository(m_oConnState)
				item.SetPropFromRs(rs)
				Me.Add(item)
				rs.MoveNext()
			Loop
			Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(kCesErrDmRepositorysFnGetAll, ex.Message)
		End Try
		Return False
	End Function

	Public Function GetAllCanManage(ByVal userId As Integer) As Boolean
		m_err.Reset()
		Try
			Clear()

			Dim item As DmRepository
			Dim rs As IESRecordset
			Dim params As New cESParams()

			' Parameter 0 supplies userId to the single ? placeholder in the join below.
			params.SetInt(0, "USER_ID", userId)
			Dim sql As String = ""
			sql = "SELECT A.* "
			sql &= " FROM ES_DMREPOSITORY A, ES_DMMANAGE B"
               sql &= " WHERE B.USER_ID = ? AND A.REPOSITORY_ID = B.REPOSITORY_ID"
               sql &= " ORDER BY A.REPOSITORY_ID"
               rs = m_oDba.ExecQuery(sql, params)
			If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then
				Return False
			End If

			If rs.eof Then
				Return True
			End If
			Do While Not rs.eof
				' Each item gets the collection's connection state rather than a separate one.
				item = New DmRepository(m_oConnState)
				item.SetPropFromRs(rs)
				Me.Add(item)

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
