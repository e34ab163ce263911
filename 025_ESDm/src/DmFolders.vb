' Loads document folders into this collection, either from the folder view narrowed by the
' repository filters or from a stored procedure that applies one user's permissions. Both loaders
' reset the error state and clear the collection first, then turn each record into a DmFolder on
' the same connection state and add it in record order. Failures are recorded in m_err and
' reported as False, and an empty result counts as success.
Imports System.Runtime.InteropServices
Imports CLDBCommon
Imports ESCOMLib
Imports ESCore3

''' <summary>
''' Set, Get All/Batch
''' </summary>
Public Class DmFolders
    Inherits Bos(Of DmFolder)
    ''' <summary>
    ''' 强制重载的filter
    ''' </summary>
    Private m_oFilters As New BoFilters(Of CESENUM_DMFOLDERS_FILTER)

    Public Sub New()
        MyBase.New(True)
    End Sub

    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb, True)
    End Sub

    ''' <summary>
    ''' GetAll reads these filters but never clears them, so filters added once apply to every later
    ''' GetAll call.
    ''' </summary>
    Public ReadOnly Property filters() As BoFilters(Of CESENUM_DMFOLDERS_FILTER)
        Get
            filters = m_oFilters
        End Get
    End Property

    Public Function GetAll() As Boolean
        Try
            m_err.Reset()
            Me.Clear()
            Dim oParams As New cESParams
            Dim index As Integer = -1
            ' Only kFilterRepositoryId becomes a condition and other filter types are passed over;
            ' index starts at -1 and is raised before each set, so the first parameter sits at
            ' position 0.
            If m_oFilters.count > 0 Then
                For i As Integer = 0 To m_oFilters.count - 1
                    With m_oFilters(i)
                        Select Case .filterType
                            Case CESENUM_DMFOLDERS_FILTER.kFilterRepositoryId
                                index += 1
                                oParams.SetInt(index, "REPOSITORY_ID", CType(.v, Integer))
                        End Select
                    End With
                Next
            End If
            Dim rst As IESRecordset
            ' Results are ordered by FOLDER_LEVEL, then by FOLDER_ID within a level, and are added
            ' in that order.
            rst = m_oDba.SelectTable( _
                "ES_V_DMFOLDER", _
                "*", _
                oParams, _
                Join(New String() {"FOLDER_LEVEL", "FOLDER_ID"}, ","))

            If m_err.CheckExecIsOk(m_oDba, Me.ToString) = False Then
                Return False
            End If

            ' No rows is still success: the collection stays empty from the Clear above.
            If rst.eof Then Return True

            Dim oFolder As DmFolder = Nothing
            Do While rst.eof = False
                oFolder = New DmFolder(m_oConnState)
                oFolder.SetPropFromRs(rst)
                Me.Add(oFolder)
                rst.MoveNext()
            Loop


            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFoldersFnGetAll, ex.Message)
        End Try
        Return False
    End Function

    Public Function GetAllWithAuth(ByVal userId As Integer, _
                                   Optional ByVal onlyGetCanWrite As Boolean = False, _
                                   Optional ByVal onlyGetOneLevel As Boolean = False, _
                                   Optional ByVal parentPath As String = "") As Boolean
        Try
            m_err.Reset()
            Me.Clear()
            Dim sSql As String

            ' The call is built as text: the flags become 1 or 0, and each quote in parentPath is
            ' doubled, so a path a'b is sent as 'a''b'.
            sSql = "exec ES_p_GetDmFolderWithUserAuth " & _
                    userId & ", " & _
                    IIf(onlyGetCanWrite, 1, 0) & ", " & _
                    IIf(onlyGetOneLevel, 1, 0) & ", '" & _
                    Replace(parentPath, "'", "''") & "'"
            Dim rstFolders As IESRecordset
            rstFolders = m_oDba.ExecQuery(sSql)

            If m_err.CheckExecIsOk(m_oDba, Me.ToString) = False Then
                Return False
            End If

            If rstFolders.eof Then Return True

            Dim oFolder As DmFolder = Nothing
            Do While rstFolders.eof = False
                oFolder = New DmFolder(m_oConnState)
                oFolder.SetPropFromRs(rstFolders)
                ' Rows from this procedure also carry the user's permission columns, copied onto
                ' each folder here.
                oFolder.SetUseAuthFromRs(rstFolders)
                Me.Add(oFolder)
                rstFolders.MoveNext()
            Loop


            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFoldersFnGetAllWithAuth, ex.Message)
        End Try
        Return False
    End Function
End Class
