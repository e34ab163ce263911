' Loads folder records into this collection, either from the ES_V_DMFOLDER view filtered by
' repository, or from the ES_p_GetDmFolderWithUserAuth procedure for one user. Both load methods
' first reset the error state and clear the collection. They then build one DmFolder per recordset
' row through SetPropFromRs and add it in row order. The authorized load also calls
' SetUseAuthFromRs on each folder. Callers set filters before calling GetAll, and any failure
' returns False with the details kept in m_err.
Imports System.Runtime.InteropServices
Imports CLDBCommon
Imports ESCore

Namespace ESDm
''' <summary>
''' 文件夹集合，可用于某个存储库下的所有文件夹，也可以用于包含子目录的文件夹（此时，只包含下一层子目录）
''' </summary>
''' <remarks></remarks>
Public Class DmFolders
    Inherits Bos(Of DmFolder)

    ''' <summary>
    ''' Callers fill these filters before GetAll. GetAll reads only entries of type
    ''' kFilterRepositoryId and skips every other filter type.
    ''' </summary>
    Private m_filters As New BoFilters(Of CESENUM_DMFOLDERS_FILTER)

    Public Sub New()
        MyBase.New(True)
    End Sub

    Public Sub New(ByVal inMC As CESTypeConnState, Optional ByVal objPath As String = "")
        MyBase.New(inMC, objPath, True)
    End Sub


    Public ReadOnly Property filters() As BoFilters(Of CESENUM_DMFOLDERS_FILTER)
        Get
            Return m_filters
        End Get
    End Property



    Public Function GetAll() As Boolean
        Dim rs As IESRecordset
        Dim params As cESParams

        Try

            m_err.Reset()
            Clear()

            params = New cESParams()

            Dim paramIdx As Integer = -1

            Dim i As Integer

            Dim filter As BoFilters(Of CESENUM_DMFOLDERS_FILTER).BoFilter

            ' Each repository filter becomes one REPOSITORY_ID parameter at the next index,
            ' starting from 0, so two such filters use indexes 0 and 1. With none, params stays
            ' empty and no REPOSITORY_ID condition is passed.
            If m_filters.count > 0 Then
                For i = 0 To m_filters.count - 1
                    filter = m_filters(i)
                    If filter.filterType = CESENUM_DMFOLDERS_FILTER.kFilterRepositoryId Then
                        paramIdx = paramIdx + 1
                        params.SetInt(paramIdx, "REPOSITORY_ID", filter.v, False)
                    End If
                Next
            End If

            rs = m_oDba.SelectTable("ES_V_DMFOLDER", "*", params, "FOLDER_LEVEL,FOLDER_ID")
            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then
                Return False
            End If
            ' An empty result counts as success, and the collection stays empty because Clear ran
            ' first.
            If rs.eof Then
                Return True
            End If

            Dim folder As DmFolder = Nothing

            While Not rs.eof
                folder = New DmFolder(m_oConnState)
                folder.SetPropFromRs(rs)
                Add(folder)
                rs.MoveNext()
            End While

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFoldersFnGetAll, ex.Message)
        End Try

        Return False
    End Function
    Public Function GetAllWithAuth(ByVal userId As Integer, Optional ByVal onlyGetCanCreate As Boolean = False, Optional ByVal onlyGetOneLevel As Boolean = False, Optional ByVal parentPath As String = "") As Boolean
        Dim rs As IESRecordset
        Dim strSql As String
        Try
            m_err.Reset()
            Clear()

            ' A Nothing path becomes empty, and each single quote is doubled so the path fits
            ' inside the quoted SQL literal; for example a'b is sent as 'a''b'.
            Dim safePath As String = If(parentPath, "").Replace("'", "''")

            ' The boolean flags are sent as 1 or 0. With userId 7, onlyGetCanCreate True and the
            ' other arguments left at their defaults, the text is exec
            ' ES_p_GetDmFolderWithUserAuth 7, 1, 0, ''. DB2 gets the same arguments in the {call
            ' ...} escape form, Rds gets a bare call with parentheses, and every other DBMS keeps
            ' the exec form.
            strSql = "exec ES_p_GetDmFolderWithUserAuth " & userId & ", " & IIf(onlyGetCanCreate, 1, 0) & ", " _
                                                                            & IIf(onlyGetOneLevel, 1, 0) & ", '" & safePath & "'"

            If m_oDba.DBMSType = DBMSTypes.kDbmsDb2 Then
                strSql = "{call ES_p_GetDmFolderWithUserAuth (" & userId & ", " & IIf(onlyGetCanCreate, 1, 0) & ", " _
                                                                            & IIf(onlyGetOneLevel, 1, 0) & ", '" & safePath & "')}"
            ElseIf m_oDba.DBMSType = DBMSTypes.kDbmsRds Then
                strSql = "call ES_p_GetDmFolderWithUserAuth (" & userId & ", " & IIf(onlyGetCanCreate, 1, 0) & ", " _
                                                                            & IIf(onlyGetOneLevel, 1, 0) & ", '" & safePath & "')"
            End If

            rs = m_oDba.ExecQuery(strSql)

            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then
                Return False
            End If
            If rs.eof Then
                Return True
            End If

            Dim folder As DmFolder = Nothing

            While Not rs.eof
                folder = New DmFolder(m_oConnState)
                folder.SetPropFromRs(rs)
                folder.SetUseAuthFromRs(rs)
                Add(folder)
                rs.MoveNext()
            End While

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFoldersFnGetAllWithAuth, ex.Message)
        End Try

        Return False
    End Function

End Class
End Namespace
