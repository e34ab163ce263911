' Loads, saves, deletes and logs one document-management folder kept in ES_DMFOLDER, and reads or
' saves its permission lists through DmAuthList. Both the constructor and SetPropFromRs fill the
' fields through Init, and each Init call resets m_bExistsDb and m_sOldName from the id and name
' it is given. Save inserts or updates through m_oDba, commits, writes a log entry and then
' reloads the row through GetOne. Delete removes the folder subtree by PATH_ID prefix and then the
' documents left without a folder, commits, and only after that deletes physical files and writes
' the log. After every insert or update, a stored procedure in the database recomputes the path
' columns.
Imports System.Runtime.InteropServices
Imports CLDBCommon
Imports ESCore

Public Class DmFolder
    Inherits Bo
    Implements IBoHasKey

#Region "Private properties"
    Private m_iFolderId As Integer '服务器文件夹ID
    Private m_sFolderName As String '服务器文件夹名
    Private m_iParentFolderId As Integer '服务器文件夹记录的父亲
    ''' <summary>
    ''' A dot-separated chain of folder ids, built the same way as the log path in NewLogSave: a
    ''' parent path ".1." and folder id 5 give ".1.5.". Delete and HasCheckedOutDoc use it as a LIKE
    ''' prefix to reach every descendant.
    ''' </summary>
    Private m_sPathId As String '路径ID
    Private m_sPathName As String '路径名称
    Private m_iFolderLevel As Integer = 0 '文件夹层次
    ''' <summary>
    ''' GetAuthOnDesign turns on ACL inheritance only when this value equals 1, and SaveAuth passes
    ''' it unchanged to the ACL save.
    ''' </summary>
    Private m_iInherit_Super As Integer '是否继承父亲的权限
    Private m_sParentFolderName As String '父文件夹名称
    Private m_sParentPathId As String '父文件夹路径ID
    Private m_sParentPathName As String '父文件夹路径名称
    Private m_iRepositoryId As Integer
    Private m_sRepositoryName As String
    ''' <summary>
    ''' The name as of the last Init call, so NewLogSave can tell whether an update renamed the
    ''' folder.
    ''' </summary>
    Private m_sOldName As String
    ''' <summary>
    ''' Created on first use by GetAclObject, or supplied through the auth property, and SaveAuth
    ''' needs it to be set.
    ''' </summary>
    Private m_oAcl As DmAuthList

    ''' <summary>
    ''' Starts as read and write until SetUseAuthFromRs, SetUseAuth or GetUseAuth replaces or
    ''' refills it.
    ''' </summary>
    Private m_oUseAuth As DmFolderUseAuth = New DmFolderUseAuth(True, True)
    ''' <summary>
    ''' The public GetOne clears these and adds one filter, and the private GetOne turns them into
    ''' WHERE parameters.
    ''' </summary>
    Private m_oFilters As BoFilters(Of CESENUM_DMFOLDER_FILTER) = New BoFilters(Of CESENUM_DMFOLDER_FILTER)()
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Only hands the connection to the base class and leaves the folder fields at their defaults,
    ''' so m_bExistsDb is not set by this constructor.
    ''' </summary>
    Public Sub New(ByVal connState As CESTypeConnState, Optional otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub
    
    ''' <summary>
    ''' Builds a folder from in-memory values without calling a base constructor that takes a
    ''' connection state. A nonzero folderId makes the object count as already stored.
    ''' </summary>
    Public Sub New(Optional ByVal folderId As Integer = 0, Optional ByVal folderName As String = "",
                   Optional ByVal parentFolderId As Integer = 0, Optional ByVal pathId As String = "",
                   Optional ByVal pathName As String = "", Optional ByVal folder_level As Integer = 0,
                    Optional ByVal parentFolderName As String = "", Optional ByVal parentPathId As String = "",
                   Optional ByVal parentPathName As String = "", Optional ByVal repository_id As Integer = 0,
                   Optional ByVal repository_name As String = "", Optional ByVal inherit_Super As Integer = 0)
        Init(folderId, folderName, parentFolderId, pathId, pathName, folder_level, parentFolderName, parentPathId,
             parentPathName, repository_id, repository_name, inherit_Super)

    End Sub

    ''' <summary>
    ''' The single place that sets every folder field. Callers such as NewRoot pass zeros and empty
    ''' strings to reset the object before reuse.
    ''' </summary>
    Public Sub Init(Optional ByVal folderId As Integer = 0, Optional ByVal folderName As String = "",
                    Optional ByVal parentFolderId As Integer = 0, Optional ByVal pathId As String = "",
                    Optional ByVal pathName As String = "", Optional ByVal folder_level As Integer = 0,
                    Optional ByVal parentFolderName As String = "", Optional ByVal parentPathId As String = "",
                    Optional ByVal parentPathName As String = "", Optional ByVal repository_id As Integer = 0,
                    Optional ByVal repository_name As String = "", Optional ByVal inherit_Super As Integer = 0)
        m_iFolderId = folderId
        m_sFolderName = folderName
        m_iParentFolderId = parentFolderId
        m_sPathId = pathId
        m_sPathName = pathName
        m_iFolderLevel = folder_level
        m_iInherit_Super = inherit_Super
        m_sParentFolderName = parentFolderName
        m_sParentPathId = parentPathId
        m_sParentPathName = parentPathName
        m_iRepositoryId = repository_id
        m_sRepositoryName = repository_name
        ' A folder id of 0 means the row is not yet stored, so Save will insert it. Any other id
        ' makes Save update it instead.
        m_bExistsDb = (m_iFolderId <> 0)
        ' Setting this here means a rename is detected against the name from the last load, not
        ' against an earlier value.
        m_sOldName = m_sFolderName
    End Sub

    ''' <summary>
    ''' The key is the integer folder id, returned boxed as Object.
    ''' </summary>
    Public ReadOnly Property Key As Object Implements IBoHasKey.Key
        Get
            Return m_iFolderId
        End Get
    End Property
#End Region

#Region "Public properties"
    Public Property folderId() As Integer
        Get
            Return m_iFolderId
        End Get
        Set(ByVal value As Integer)
            m_iFolderId = value
        End Set
    End Property

    Public Property folderName() As String
        Get
            Return m_sFolderName
        End Get
        Set(ByVal value As String)
            m_sFolderName = value
        End Set
    End Property

    Public Property parentFolderId() As Integer
        Get
            Return m_iParentFolderId
        End Get
        Set(ByVal value As Integer)
            m_iParentFolderId = value
        End Set
    End Property

    Public Property pathId() As String
        Get
            Return m_sPathId
        End Get
        Set(ByVal value As String)
            m_sPathId = value
        End Set
    End Property

    Public Property pathName() As String
        Get
            Return m_sPathName
        End Get
        Set(ByVal value As String)
            m_sPathName = value
        End Set
    End Property

    Public Property parentFolderName() As String
        Get
            Return m_sParentFolderName
        End Get
        Set(ByVal value As String)
            m_sParentFolderName = value
        End Set
    End Property

    Public Property parentPathId() As String
        Get
            Return m_sParentPathId
        End Get
        Set(ByVal value As String)
            m_sParentPathId = value
        End Set
    End Property

    Public Property parentPathName() As String
        Get
            Return m_sParentPathName
        End Get
        Set(ByVal value As String)
            m_sParentPathName = value
        End Set
    End Property

    Public Property folderLevel() As Integer
        Get
            Return m_iFolderLevel
        End Get
        Set(ByVal value As Integer)
            m_iFolderLevel = value
        End Set
    End Property

    Public Property repositoryId() As Integer
        Get
            Return m_iRepositoryId
        End Get
        Set(ByVal value As Integer)
            m_iRepositoryId = value
        End Set
    End Property

    Public Property repositoryName() As String
        Get
            Return m_sRepositoryName
        End Get
        Set(ByVal value As String)
            m_sRepositoryName = value
        End Set
    End Property

    Public Property Inherit_Super() As Integer
        Get
            Return m_iInherit_Super
        End Get
        Set(ByVal value As Integer)
            m_iInherit_Super = value
        End Set
    End Property

    '所有的用户的权限列表

    Public Property auth() As DmAuthList
        Get
            Return m_oAcl
        End Get
        Set(ByVal value As DmAuthList)
            ' Assigning Nothing is ignored, so the current list stays in place.
            If value IsNot Nothing Then
                m_oAcl = value
                ' A list that is not connected is attached to this folder's connection state, so
                ' later ACL calls run on the same connection.
                If Not m_oAcl.Connected Then
                    m_oAcl.Connect(m_oConnState)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' A parent id of 0 is stored as NULL by Add and Update, so root folders are those with no
    ''' parent row.
    ''' </summary>
    Public ReadOnly Property isRoot() As Boolean
        Get
            Return (m_iParentFolderId = 0)
        End Get
    End Property
    '每个用户对自己的权限， 当用户打开文件夹，查看文件夹的内容时使用

    Public ReadOnly Property useAuth() As DmFolderUseAuth
        Get
            ' Returns the object itself, so changes made through it are visible to this folder.
            Return m_oUseAuth
        End Get
    End Property
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Add and Update only write through m_oDba and leave the commit to the CommitTrans call here.
    ''' On failure the error is recorded in m_err and False is returned.
    ''' </summary>
    Public Function Save() As Boolean '增加或更新
        Try
            m_err.Reset()
            ' m_bExistsDb changes only after NewLogSave, so NewLogSave still sees the state from
            ' before this save and picks the insert or update entry accordingly.
            If Not m_bExistsDb Then
                'insert
                If Not Add(m_oDba) Then Return False
            Else
                If Not Update(m_oDba) Then Return False
            End If
            ' The log is written only after a successful commit, so a rolled-back save leaves no
            ' log entry.
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString)
                Return False
            End If
            NewLogSave()
            ' Reloading marks the folder as stored and reads the path fields that Add left empty.
            GetOne(m_iFolderId)
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmFolderFnSave, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Clears earlier filters so that exactly one condition applies. For example, GetOne(".1.5.",
    ''' kFilterPathId) looks the folder up by path id instead of by folder id.
    ''' </summary>
    Public Function GetOne(folder As Object,
                           Optional filterType As CESENUM_DMFOLDER_FILTER = CESENUM_DMFOLDER_FILTER.kFilterFolderId) _
        As Boolean
        Try
            m_err.Reset()

            ' Without this, filters from an earlier lookup would be added to this query with AND.
            m_oFilters.Clear()
            m_oFilters.Add(filterType, folder)

            Return GetOne()
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmFolderFnGetOne, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' When a caller passes its own accessor, the work joins that accessor's transaction and the
    ''' deletion entries go into the caller's log, which this method does not save. Without an
    ''' accessor, it uses m_oDba and creates and saves its own log.
    ''' </summary>
    Public Function Delete(Optional dba As CLDBCommon.IDBAccessor = Nothing, Optional log As DmLog = Nothing) As Boolean
        Dim ret As Boolean = True

        Try
            m_err.Reset()

            ' ret records whether the accessor came from the caller, and later decides who owns
            ' the log.
            If dba Is Nothing Then
                ret = False
                dba = m_oDba
            End If
            ' An empty path id would make the patterns below match every folder.
            If String.IsNullOrEmpty(m_sPathId) AndAlso Not GetOne(m_iFolderId) Then Return False

            '检查是否有修改权限
            If Not CheckWriteAuth() Then Return False
            '检查是否其下有被检出的文件
            Dim hasCheckedOut As Boolean = True
            ' Any checked-out document anywhere under the folder blocks the whole delete before
            ' any row is touched.
            If Not HasCheckedOutDoc(m_sPathId, hasCheckedOut) Then Return False
            If hasCheckedOut Then
                m_err.SetError(kCesErrDmFolderDeleteHasCheckedOut, ResourceExternal.LoadResString("R1032")) 'ES_R1032=有被检出的文件，不能删除
                Return False
            End If

            ' The document list is read before the rows are deleted, because after the delete it
            ' could no longer be found by folder, and the loops below still need it for history,
            ' logs and file removal.
            Dim docs As New DmDocs(m_oConnState, "", False)
            '得到子文件夹下的所有文件
            If Not docs.GetAllInFolderIncludeSubDir(m_iFolderId) Then
                m_err.CheckExecIsOk(docs)
                Return False
            End If
            '记录History  
            Dim doc As DmDoc
            ' History is written through the same accessor, so it is committed together with the
            ' deletion.
            For Each doc In docs.List
                If Not doc.AddHistory(dba) Then
                    m_err.CheckExecIsOk(doc)
                    Return False
                End If
            Next

            '删除所有的子目录
            Dim cond As New cESParams
            ' With path id ".1.5." the pattern ".1.5.%" matches the folder itself and every
            ' descendant such as ".1.5.12.", but not a sibling such as ".1.6.".
            cond.SetText(0, "PATH_ID", m_sPathId & "%", , , " like ")
            If Not dba.DeleteTable("ES_DMFOLDER", cond) Then
                m_err.CheckExecIsOk(dba)
                Return False
            End If
            '删除所有的子目录中的文件
            Dim sql As String
            ' Removes documents whose folder row no longer exists, which covers every document in
            ' the subtree that was just deleted.
            sql = "delete a from ES_DMDOC a where not exists (select * from ES_DMFOLDER b where a.FOLDER_ID=b.FOLDER_ID)"
            cond.Clear()
            If Not dba.ExecSql(sql, cond) Then
                m_err.CheckExecIsOk(dba)
                Return False
            End If
            ' The commit runs even when the accessor came from the caller, so the caller's pending
            ' work is committed here as well.
            If Not dba.CommitTrans() Then
                m_err.CheckExecIsOk(dba)
                Return False
            End If

            ' The log is built only after the commit, from the fields the folder held before
            ' deletion.
            If Not ret Then
                log = NewLogDelete()
            End If
            ' Physical files are removed only after the database commit, so a failed transaction
            ' does not lose files that are still referenced.
            For Each doc In docs.List
                doc.PushLogDelete(log)
                doc.DeleteFile(doc.repositoryId, doc.phyurl)
            Next
            If Not ret Then
                log.Save()
            End If
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFolderFnDelete, ex.Message)
        End Try
        Return False
    End Function

    '检查是否有被检出的文件
    Public Function HasCheckedOutDoc(pathId As String, ByRef ret As Boolean) As Boolean
        Try
            ' Starts as True, so a caller that ignores the return value treats a failed query as
            ' "has checked-out documents".
            ret = True
            Dim condition As New cESParams
            Dim params As New cESParams
            With params
                .SetInt(0, "STATE", CESENUM_DMDOC_STATE.kDmDocStateCheckedout)
                ' A prefix match on PATH_ID, so documents in the folder and in all of its
                ' subfolders are counted.
                .SetText(1, "PATH_ID", pathId & "%", , , "like")
            End With
            Dim rs As CLDBCommon.IESRecordset
            rs = m_oDba.SelectTable("ES_V_DMDOC", "1", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False
            ' One matching row is enough, so the query selects only the constant 1.
            ret = Not rs.eof
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFolderFnHasCheckedOutDoc, ex.Message)
        End Try
        Return False
    End Function

    '建立服务器的ROOT
    Public Function NewRoot(name As String, dba As IDBAccessor) As Boolean
        Try
            m_err.Reset()
            ' Resets every field, including the id. With the id at 0, Add asks for a new id.
            Init(0, name, 0, "", "", 0, "", "", "", 0, "", 0)
            ' The insert is not committed here. The caller commits through the accessor it passed
            ' in.
            Return Add(dba)
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFolderFnNewRoot, ex.Message)
        End Try

        Return False
    End Function

    Public Sub SetPropFromRs(rs As CLDBCommon.IESRecordset)
        ' Missing columns fall back to 0 or an empty string. A FOLDER_ID of 0 would leave the
        ' object marked as not stored.
        Init(rs.fieldsInt("FOLDER_ID", 0), rs.fieldsText("FOLDER_NAME", ""), rs.fieldsInt("PARENT_FOLDER_ID", 0),
             rs.fieldsText("PATH_ID", ""),
             rs.fieldsText("PATH_NAME", ""), rs.fieldsInt("FOLDER_LEVEL", 0),
             rs.fieldsText("PARENT_FOLDER_NAME", ""),
             rs.fieldsText("PARENT_PATH_ID", ""), rs.fieldsText("PARENT_PATH_NAME", ""),
             rs.fieldsInt("REPOSITORY_ID", 0),
             rs.fieldsText("REPOSITORY_NAME", ""), rs.fieldsInt("INHERIT_SUPER", 0))
    End Sub

    Public Sub SetUseAuthFromRs(rs As CLDBCommon.IESRecordset)
        m_oUseAuth.SetPropFromRs(rs)
    End Sub

    Friend Sub SetUseAuth(r As Boolean, w As Boolean)
        m_oUseAuth.Init(r, w)
    End Sub

    ''' <summary>
    ''' Looks for another folder with the same name under the same parent. It does not reset m_err
    ''' first, and it returns False both on a duplicate name and on a query error.
    ''' </summary>
    Public Function CheckNameIsUnique() As Boolean
        Try
            '检查同一目录下不能含有相同的文件夹
            Dim cond As New cESParams
            Dim paramNum As Integer = -1
            Dim newName As String = m_sFolderName
            Dim rs As IESRecordset = Nothing
            Dim sqlstr As String = "select 1 from ES_DMFOLDER where FOLDER_NAME=?"
            paramNum = paramNum + 1
            cond.SetText(paramNum, "FOLDER_NAME", newName)
            ' A parent id of 0 is stored as NULL, so root folders are compared with IS NULL,
            ' because an equality test would never match.
            If m_iParentFolderId > 0 Then
                sqlstr = sqlstr & " and PARENT_FOLDER_ID=?"
                paramNum = paramNum + 1
                cond.SetInt(paramNum, "PARENT_FOLDER_ID", m_iParentFolderId)
            Else
                sqlstr = sqlstr & " and PARENT_FOLDER_ID IS NULL"
            End If
            If Not m_bExistsDb Then
                rs = m_oDba.ExecQuery(sqlstr, cond)
            Else
                ' A stored folder excludes its own row, so saving it without changing its name
                ' does not count as a clash. For example, folder 12 adds the condition
                ' FOLDER_ID<>12 as parameter index 2.
                sqlstr = sqlstr & " and FOLDER_ID<>? "
                paramNum = paramNum + 1
                cond.SetInt(paramNum, "FOLDER_ID", m_iFolderId)
                rs = m_oDba.ExecQuery(sqlstr, cond)
            End If
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False
            If rs.rowCount > 0 Then
                m_err.SetError(kCesErrDmFolderNameExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1006"), newName),
                               Me.ToString)
                Return False
            End If

            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFolderFnCheckNameIsUnique, ex.Message)
        End Try
        Return False
    End Function

    '获得该文件夹的权限，用于管理员修改和增加
    Public Function GetAuthOnDesign() As Boolean
        Try
            m_err.Reset()
            ' Creates the list only if none exists, so an ACL supplied through the auth property
            ' is kept.
            GetAclObject()
            If Not m_oAcl.GetManagerAuth(m_iFolderId) Then
                m_err.CheckExecIsOk(m_oAcl)
                Return False
            End If

            '不继承父亲的权限
            Dim acount As Integer = m_oAcl.Count
            ' The folder's own entries are loaded with the inheritance flag taken from
            ' INHERIT_SUPER.
            m_oAcl.isInheritance = (m_iInherit_Super = 1)
            If Not m_oAcl.GetAllOnDesign(m_iFolderId) Then
                m_err.CheckExecIsOk(m_oAcl)
                Return False
            End If

            If m_oAcl.isInheritance Then
                If Not isRoot Then
                    '获取父亲的权限
                    m_oAcl.isInheritance = True
                End If
                ' When the folder inherits, a second load with the extra True argument runs. This
                ' happens for root folders too.
                If Not m_oAcl.GetAllOnDesign(m_iFolderId, True) Then
                    m_err.CheckExecIsOk(m_oAcl)
                    Return False
                End If
            End If

            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFolderFnGetAuthOnDesign, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A folderId of 0 means this folder's own id. The result is written into the caller's useAuth
    ''' object.
    ''' </summary>
    Public Function GetUseAuth(ByRef useAuth As DmFolderUseAuth, userId As Integer, Optional ByVal folderId As Integer = 0) _
        As Boolean
        Try
            m_err.Reset()
            If folderId = 0 Then
                folderId = m_iFolderId
            End If
            GetAclObject()
            If Not m_oAcl.GetFolderUseAuth(useAuth, userId, folderId) Then
                m_err.CheckExecIsOk(m_oAcl)
                Return False
            End If
            ' Keeps a reference to the caller's object, so the useAuth property and the caller
            ' share the same instance afterwards.
            m_oUseAuth = useAuth
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFolderFnGetUseAuth, ex.Message)
        End Try
        Return False
    End Function

    Public Function SaveAuth() As Boolean
        Try
            m_err.Reset()

            ' If no ACL was loaded or assigned, m_oAcl is Nothing. The call then throws and ends
            ' in the kCesErrDmFolderFnSaveAuth error.
            If Not m_oAcl.Save(m_iFolderId, Nothing, m_iInherit_Super) Then
                m_err.CheckExecIsOk(m_oAcl)
                Return False
            End If

            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFolderFnSaveAuth, ex.Message)
        End Try
        Return False
    End Function

    '检查文件夹下是否有被检出的文件
    Public Function checkHasCheckOut() As Boolean
        Try
            Dim cond As New CLDBCommon.cESParams
            Dim rs As CLDBCommon.IESRecordset = Nothing
            ' Counts documents with STATE 1 in any folder whose path contains this folder's id.
            Dim sqlstr As String = "select count(*) from ES_DMDOC where STATE = 1 and FOLDER_ID in (select FOLDER_ID from ES_DMFOLDER where PATH_ID like ?)"
            ' Folder id 5 gives "%.5.%", which matches ".1.5." and ".1.5.12." but not ".1.15.",
            ' because the dots mark the edges of the id.
            cond.SetText(0, "PATH_ID", "%." & m_iFolderId.ToString() & ".%")
            rs = m_oDba.ExecQuery(sqlstr, cond)
            Dim num As Integer = 0
            num = rs.fieldsInt(0)
            ' A count of zero and a caught exception both return False. Only m_err tells the two
            ' cases apart.
            If (0 = num) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            m_err.SetError(kCesErrDmForlderCheckHasCheckOut, ex.Message)
        End Try

        Return False
    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Reads the first row of ES_V_DMFOLDER that matches every filter in m_oFilters and loads it
    ''' through SetPropFromRs.
    ''' </summary>
    Private Function GetOne() As Boolean
        Try
            m_err.Reset()
            Dim rs As CLDBCommon.IESRecordset
            Dim params As New cESParams
            Dim sMsg As String = ResourceExternal.LoadResString("R1033") 'ES_R1033=指定的文件夹（%1）不存在！
            Dim index As Integer = -1
            If m_oFilters.count > 0 Then
                For i As Integer = 0 To m_oFilters.count - 1
                    Dim filter As BoFilters(Of CESENUM_DMFOLDER_FILTER).BoFilter = m_oFilters(i)
                    ' Each filter replaces the not-found message, so the message names the value
                    ' of the last filter.
                    sMsg = m_err.GetErrMsg(ResourceExternal.LoadResString("R1034"), filter.v)
                    ' Filter types other than these three add no condition.
                    Select Case filter.filterType
                        Case CESENUM_DMFOLDER_FILTER.kFilterFolderId
                            index = index + 1
                            params.SetInt(index, "FOLDER_ID", CInt(filter.v))
                        Case CESENUM_DMFOLDER_FILTER.kFilterPathId
                            index = index + 1
                            params.SetText(index, "PATH_ID", CStr(filter.v))
                        Case CESENUM_DMFOLDER_FILTER.kFilterPathName
                            index = index + 1
                            params.SetText(index, "PATH_NAME", CStr(filter.v))
                    End Select
                Next
            End If

            rs = m_oDba.SelectTable("ES_V_DMFOLDER", "*", params)
            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then Return False
            ' No matching row is reported as kCesErrDmFolderNotExists with the message built
            ' above, and the fields are left unchanged.
            If rs.eof Then
                m_err.SetError(kCesErrDmFolderNotExists, sMsg)
                Return False
            End If
            SetPropFromRs(rs)
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch ex As Exception
            m_err.SetError(kCesErrDmFolderFnGetOne, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Inserts only the id, name, parent and level, then runs UpdateChildren. It does not commit.
    ''' </summary>
    Private Function Add(dba As IDBAccessor) As Boolean
        If m_iFolderId = 0 Then
            '未指定文件夹ID
            m_iFolderId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdDmFolderId, 1)
            If Not m_err.CheckExecIsOk(DBPub) Then
                Return False
            End If
        End If

        Dim paramNum As Integer = -1
        Dim params As New cESParams
        paramNum = paramNum + 1
        params.SetInt(paramNum, "FOLDER_ID", m_iFolderId)
        paramNum = paramNum + 1
        params.SetText(paramNum, "FOLDER_NAME", m_sFolderName)
        paramNum = paramNum + 1
        ' The last argument is True when the parent id is 0. This matches the PARENT_FOLDER_ID IS
        ' NULL test in CheckNameIsUnique.
        params.SetInt(paramNum, "PARENT_FOLDER_ID", m_iParentFolderId, m_iParentFolderId = 0)
        paramNum = paramNum + 1
        ' Every new row is inserted with level 1, whatever its depth, and the procedure call below
        ' then rewrites this level.
        params.SetInt(paramNum, "FOLDER_LEVEL", 1)
        If Not dba.InsertTable("ES_DMFOLDER", params) Then
            m_err.CheckExecIsOk(dba, Me.ToString)
            Return False
        End If

        ''将PATH_ID、PATH_NAME、FOLDER_LEVEL全部更新了
        If Not UpdateChildren(m_iFolderId, dba) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes the in-memory name, parent and path fields for this folder id, and then has the
    ''' procedure rebuild the paths beneath it. It does not commit.
    ''' </summary>
    Friend Function Update(dba As IDBAccessor) As Boolean
        Dim paramNum As Integer = -1

        Dim params As New cESParams
        paramNum = paramNum + 1
        params.SetText(paramNum, "FOLDER_NAME", m_sFolderName)
        paramNum = paramNum + 1
        params.SetInt(paramNum, "PARENT_FOLDER_ID", m_iParentFolderId, m_iParentFolderId = 0)
        paramNum = paramNum + 1
        params.SetText(paramNum, "PATH_ID", m_sPathId)
        paramNum = paramNum + 1
        params.SetText(paramNum, "PATH_NAME", m_sPathName)
        paramNum = paramNum + 1
        params.SetInt(paramNum, "FOLDER_LEVEL", m_iFolderLevel)

        Dim cond As New cESParams
        cond.SetInt(0, "FOLDER_ID", m_iFolderId)
        ' The Boolean result of UpdateTable is not used. Success is judged by m_err.CheckExecIsOk
        ' on the accessor.
        dba.UpdateTable("ES_DMFOLDER", params, cond)
        If Not m_err.CheckExecIsOk(dba) Then Return False

        '级联更新
        If Not UpdateChildren(m_iFolderId, dba) Then
            Return False
        End If

        Return True
    End Function


    '更新子文件夹的PATH_ID,PATH_NAME,FOLDER_LEVEL
    Private Function UpdateChildren(parentFolderId As Integer, dba As IDBAccessor) As Boolean
        Dim paramNum As Integer
        Dim cond As New cESParams
        paramNum = -1
        paramNum = paramNum + 1
        cond.SetInt(paramNum, "FOLDER_ID", parentFolderId)
        paramNum = paramNum + 1
        ' The procedure is given a backslash as its separator argument.
        cond.SetText(paramNum, "splitChar", "\")
        Dim str As String = "exec ES_p_AdjustDmFolderPath ?,?"
        If Not dba.ExecSql(str, cond) Then
            m_err.CheckExecIsOk(dba)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reuses an existing list, so ACL state loaded earlier stays in place between calls.
    ''' </summary>
    Private Sub GetAclObject()
        If m_oAcl Is Nothing Then
            m_oAcl = New DmAuthList(m_oConnState)
        End If
    End Sub

    ''' <summary>
    ''' Checks the logged-in user's rights with a separate DmAuthList, so m_oAcl and the design-time
    ''' ACL are not touched.
    ''' </summary>
    Private Function CheckWriteAuth() As Boolean
        Dim acl As New DmAuthList(m_oConnState)
        Dim fua As New DmFolderUseAuth(True, True)
        ' The default of read and write is replaced by what GetFolderUseAuth loads for this user
        ' and folder.
        If Not acl.GetFolderUseAuth(fua, m_oConnState.loginInfo.userId, m_iFolderId) Then
            m_err.CheckExecIsOk(acl)
            Return False
        End If
        If Not fua.w Then
            m_err.SetError(kCesErrDmFolderNoWriteAuth, m_err.GetErrMsg(ResourceExternal.LoadResString("R1035"), m_sFolderName))
            Return False
        End If
        Return True
    End Function
#End Region

#Region "log"
    ''' <summary>
    ''' Save calls this before the reload, so m_bExistsDb still shows whether this save was an
    ''' insert, and m_sPathName and m_sParentPathId still hold their in-memory values.
    ''' </summary>
    Private Sub NewLogSave()
        Dim log As New DmLog(m_oConnState)
        Dim ptStr As String
        Dim s As String
        If Not m_bExistsDb Then
            ' When there is no parent path, "." is used, so a new root folder with id 3 is logged
            ' with path ".3.". Under parent ".1." the same id gives ".1.3.".
            ptStr =
                IIf(String.IsNullOrEmpty(m_sParentPathId), ".", m_sParentPathId) & m_iFolderId.ToString & "."
            log.SaveNewLog(ResourceExternal.LoadResString("R1036"), "", m_iFolderId,
                           CESENUM_DMLOG_OBJTYPE.kObjIsFolder, CESENUM_DMLOG_OPTYPE.kDmLogOpAdd,
                           m_err.GetErrMsg(ResourceExternal.LoadResString("R1037"), m_sFolderName, m_sParentPathName),
                           m_iRepositoryId, ptStr)

        Else
            s = ResourceExternal.LoadResString("R1038") 'ES_R1038=原文件夹路径名=%1\n'
            ' The new-name part is added only when the name differs from the one recorded at the
            ' last Init.
            If m_sFolderName <> m_sOldName Then
                s = s & ResourceExternal.LoadResString("R1039") 'ES_R1039=新文件夹名=%2'
            End If
            ' %1 is filled with the path name and %2 with the folder name.
            s = m_err.GetErrMsg(s, m_sPathName, m_sFolderName)
            log.SaveNewLog(ResourceExternal.LoadResString("R1040"), "", m_iFolderId, CESENUM_DMLOG_OBJTYPE.kObjIsFolder,
                           CESENUM_DMLOG_OPTYPE.kDmLogOpUpdate, s, m_iRepositoryId, m_sPathId)
        End If
    End Sub

    ''' <summary>
    ''' Builds a delete entry from the folder's current name, path and repository. It uses NewLog
    ''' rather than SaveNewLog, so Delete can add document entries before it saves the log.
    ''' </summary>
    Private Function NewLogDelete(Optional desc As String = "") As DmLog
        Dim log As New DmLog(m_oConnState)
        log.NewLog(ResourceExternal.LoadResString("R1041"), desc, m_iFolderId, CESENUM_DMLOG_OBJTYPE.kObjIsFolder,
                   CESENUM_DMLOG_OPTYPE.kDmLogOpDelete,
                   m_err.GetErrMsg(ResourceExternal.LoadResString("R1042"), m_sFolderName, m_sPathName), m_iRepositoryId,
                   m_sPathId)
        Return log
    End Function

#End Region

End Class
