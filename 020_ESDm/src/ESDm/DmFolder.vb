' Loads, creates, updates and deletes one document-management folder row, together with its
' permissions and log entries. Reading goes GetOne, then GetFolder, then SetPropFromRs, then Init,
' and Init sets the inherited m_bExistsDb flag whenever the id is non-zero. Save uses that flag to
' choose between an insert (InitNewFolder) and an update (UpdateFolder), and both rebuild the path
' columns through the ES_p_AdjustDmFolderPath procedure. Save then commits, writes a log and
' reloads the row. Delete checks the user's delete right and any checked-out documents, removes
' the folder subtree by PATH_ID prefix along with its orphaned documents, and only after the
' commit logs each document and removes its stored file.
Imports CLDBCommon.CLDbModule
Imports CLDBCommon
Imports ESCore
Imports System.Runtime.InteropServices

Namespace ESDm
Public Class DmFolder
    Inherits Bo
    Implements IBoHasKey

#Region "Constructor"
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal connName As String = "")
        MyBase.New(connState, connName)
    End Sub

    Public Sub New(Optional ByVal folderId As Integer = 0, Optional ByVal folderName As String = "", Optional ByVal parentFolderId As Integer = 0, Optional ByVal pathId As String = "", Optional ByVal pathName As String = "", Optional ByVal folderLevel As Integer = 0, Optional ByVal parentFolderName As String = "", Optional ByVal parentPathId As String = "", Optional ByVal parentPathName As String = "", Optional ByVal repositoryId As Integer = 0, Optional ByVal repositoryName As String = "", Optional ByVal inheritSuper As Integer = 0)
        ' Every parameter is optional, so New() gives an unsaved folder with id 0, and m_bExistsDb
        ' stays False until an id is set through Init.
        Init(folderId, folderName, parentFolderId, pathId, pathName, folderLevel, parentFolderName, parentPathId, parentPathName, repositoryId, repositoryName, inheritSuper)
    End Sub

    ''' <summary>
    ''' Overwrites every field, so an argument left out resets that field to its default rather than
    ''' keeping its old value. _oldFolderName is taken from the new name here, so a later rename is
    ''' only noticed if Init is not called again before SaveLogAfterSave.
    ''' </summary>
    Public Sub Init(Optional ByVal folderId As Integer = 0, Optional ByVal folderName As String = "", Optional ByVal parentFolderId As Integer = 0, Optional ByVal pathId As String = "", Optional ByVal pathName As String = "", Optional ByVal folder_level As Integer = 0, _
                                        Optional ByVal parentFolderName As String = "", Optional ByVal parentPathId As String = "", Optional ByVal parentPathName As String = "", _
                                        Optional ByVal repository_id As Integer = 0, Optional ByVal repository_name As String = "", Optional ByVal inherit_Super As Integer = 0)
        _folderId = folderId
        _folderName = folderName
        _parentFolderId = parentFolderId
        _pathId = pathId
        _pathName = pathName
        _folder_level = folder_level

        _inheritSuper = inherit_Super 'v4.1

        _parentFolderName = parentFolderName
        _parentPathId = parentPathId
        _parentPathName = parentPathName
        _repository_id = repository_id
        _repository_name = repository_name
        ' A non-zero id alone marks the folder as stored. New(5) is therefore treated as existing,
        ' and Save will update it rather than insert it.
        m_bExistsDb = (_folderId <> 0)
        _oldFolderName = _folderName

    End Sub

#End Region  '----Constructor

#Region "Public Property"

    Public ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            ' The integer id is boxed as Object to satisfy IBoHasKey.
            Return _folderId
        End Get
    End Property

    Public Property folderId() As Integer
        Get
            Return _folderId
        End Get
        Set(ByVal Value As Integer)
            _folderId = Value
        End Set
    End Property

    Public Property folderName() As String
        Get
            Return _folderName
        End Get
        Set(ByVal Value As String)
            _folderName = Value
        End Set
    End Property

    Public Property parentFolderId() As Integer
        Get
            Return _parentFolderId
        End Get
        Set(ByVal Value As Integer)
            _parentFolderId = Value
        End Set
    End Property

    Public Property pathId() As String
        Get
            Return _pathId
        End Get
        Set(ByVal Value As String)
            _pathId = Value
        End Set
    End Property

    Public Property pathName() As String
        Get
            Return _pathName
        End Get
        Set(ByVal Value As String)
            _pathName = Value
        End Set
    End Property

    Public Property parentFolderName() As String
        Get
            Return _parentFolderName
        End Get
        Set(ByVal Value As String)
            _parentFolderName = Value
        End Set
    End Property

    Public Property parentPathId() As String
        Get
            Return _parentPathId
        End Get
        Set(ByVal Value As String)
            _parentPathId = Value
        End Set
    End Property

    Public Property parentPathName() As String
        Get
            Return _parentPathName
        End Get
        Set(ByVal Value As String)
            _parentPathName = Value
        End Set
    End Property

    Public Property folderLevel() As Integer
        Get
            Return _folder_level
        End Get
        Set(ByVal Value As Integer)
            _folder_level = Value
        End Set
    End Property

    Public Property repositoryId() As Integer
        Get
            Return _repository_id
        End Get
        Set(ByVal Value As Integer)
            _repository_id = Value
        End Set
    End Property

    Public Property repositoryName() As String
        Get
            Return _repository_name
        End Get
        Set(ByVal Value As String)
            _repository_name = Value
        End Set
    End Property

    Public Property Inherit_Super() As Integer '4.2--2012-6-18
        Get
            Return _inheritSuper
        End Get
        Set(ByVal Value As Integer)
            _inheritSuper = Value
        End Set
    End Property

#End Region  '----Public Property

#Region "Property"
    Public Property auth() As DmAuthList
        Get
            Return _auth
        End Get
        Set(ByVal Value As DmAuthList)
            ' A Nothing value is ignored, so the current list is kept rather than cleared.
            If (Value Is Nothing) Then
                Return
            End If
            _auth = Value
            ' An assigned list that is not yet connected is connected with this folder's own
            ' connection state, so later permission calls use the same connection.
            If Not _auth.Connected Then
                _auth.Connect(MyBase.m_oConnState)
            End If
        End Set
    End Property

    ''' <summary>
    ''' 文件夹是否根目录
    ''' </summary>
    Public ReadOnly Property isRoot() As Boolean
        Get
            ' A folder is a root only when its parent id is 0, which is also the value Init gives
            ' by default.
            Return _parentFolderId = 0
        End Get
    End Property

    ''' <summary>
    ''' 只有各查询函数返回的RecordSet包含权限字段，才能使用此属性获取权限
    ''' </summary>
    ''' <remarks>获取folder的权限后，调用setUseAuthFromRs()函数，可设置本属性的值</remarks>
    Public ReadOnly Property useAuth() As DmFolderUseAuth
        Get
            ' Holds full access by default, as _useAuth is built. It changes only through
            ' SetUseAuthFromRs, setUseAuth or a successful GetUseAuth.
            Return _useAuth
        End Get
    End Property

#End Region  '---Property

#Region "Public Function"
    ''' <summary>
    ''' 存盘
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()

            ' The choice between insert and update rests only on m_bExistsDb, which Init derives
            ' from the id, not on whether the row is really in the table.
            If (Not m_bExistsDb) Then
                If Not InitNewFolder(m_oDba) Then
                    Return False
                End If
            Else
                If Not UpdateFolder(m_oDba) Then
                    Return False
                End If
            End If
            ' Both InitNewFolder and UpdateFolder leave their work on m_oDba uncommitted, and this
            ' call commits the insert or update together with the path rebuild.
            If Not m_oDba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba, ToString())
                Return False
            End If
            ' The log has to be written before the reload below. GetOne calls Init, which sets
            ' m_bExistsDb to True and resets _oldFolderName, so a new folder would otherwise be
            ' logged as an update and a rename would be missed.
            SaveLogAfterSave() '增加日志
            ' Reloading marks the folder as stored and reads the path fields that the insert left
            ' empty.
            GetOne(_folderId)
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(kCesErrDmFolderFnSave, e.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 根据文件夹ID或文件夹路径获取文件夹信息
    ''' </summary>
    ''' <param name="folder">文件夹ID、文件夹名称或文件夹路径</param>
    ''' <param name="filterType">过滤类型</param>
    Public Function GetOne(ByVal folder As Object, Optional ByVal filterType As CESENUM_DMFOLDER_FILTER = CESENUM_DMFOLDER_FILTER.kFilterFolderId) As Boolean
        Try
            m_err.Reset()
            ' Any earlier filter is dropped, so each call looks up by exactly one criterion, which
            ' is the folder id unless filterType says otherwise.
            _filters.Clear()
            _filters.Add(filterType, folder)
            Return GetFolder() '根据文件夹ID获取一个文件夹实例
        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(kCesErrDmFolderFnGetOne, e.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 删除文件夹，包括文件夹下所有的DmDoc
    ''' </summary>
    ''' <param name="dba">IDBAccessor</param>
    ''' <param name="log">DmLog</param>
    Public Function Delete(Optional ByVal dba As CLDBCommon.IDBAccessor = Nothing, Optional ByVal log As DmLog = Nothing) As Boolean
        ' Stays True only when the caller passes its own accessor. In that case the caller's log
        ' is used and not saved here; otherwise this method builds and saves its own log entry.
        Dim bNoTran As Boolean = True
        Try
            m_err.Reset()
            If (dba Is Nothing) Then
                bNoTran = False
                dba = m_oDba
            End If
            ' An empty path id would make the pattern below match every folder.
            If String.IsNullOrEmpty(_pathId) AndAlso Not GetOne(_folderId) Then
                Return False
            End If
            ' HasAuth checks the canDelete right of the logged-in user on this folder only, not on
            ' each subfolder.
            If Not HasAuth() Then
                Return False
            End If
            ' Starts as True, so a failed check can never leave the folder looking free of
            ' checked-out documents.
            Dim hasCheckedOut As Boolean = True
            If Not HasCheckedOutDoc(_pathId, hasCheckedOut) Then
                Return False
            End If
            If hasCheckedOut Then
                m_err.SetError(kCesErrDmFolderDeleteHasCheckedOut, ResourceExternal.LoadResString("R1032")) '存在检出文件，不能删除文件夹
                Return False
            End If
            Dim doc As DmDoc
            Dim docs As New DmDocs(m_oConnState)
            ' Documents are gathered before any rows are removed. The same list is needed after
            ' the commit for logging and for deleting stored files.
            If (Not docs.GetAllInFolderIncludeSubDir(_folderId, False)) Then
                m_err.CheckExecIsOk(docs)
                Return False
            End If
            'v4.2 删除文档事件，清理其它应用的相关数据   2012-3-21
            For Each doc In docs.List
                ' Each document's delete event runs on the same accessor before the folder rows
                ' go, so a failure here returns before any folder row is removed.
                If (Not doc.DeleteDocEvent(dba)) Then
                    m_err.CheckExecIsOk(doc)
                    Return False
                End If
            Next
            'delete doc in folder
            Dim params As New CLDBCommon.cESParams()
            ' The prefix match takes this folder and every descendant. For PATH_ID ".3.8." the
            ' pattern ".3.8.%" matches ".3.8." and ".3.8.15.", but not ".3.80.", because the path
            ' ends with a dot.
            params.SetText(0, "PATH_ID", _pathId & "%", False, False, " like ")
            If (Not dba.DeleteTable("ES_DMFOLDER", params)) Then
                m_err.CheckExecIsOk(dba)
                Return False
            End If

            ' Documents are removed by finding rows whose folder no longer exists, so the
            ' documents of every deleted subfolder go with them. Only SQL Server takes the "delete
            ' a from" form; other databases get the aliased form without the table prefix.
            Dim sql As String = "delete a from ES_DMDOC a where not exists (select * from ES_DMFOLDER b where a.FOLDER_ID=b.FOLDER_ID)"
            If (dba.DBMSType <> CLDBCommon.DBMSTypes.kMSSqlServer) Then
                sql = "delete from ES_DMDOC a where not exists (select * from ES_DMFOLDER b where a.FOLDER_ID=b.FOLDER_ID)"
            End If
            params.Clear()
            If (Not dba.ExecSql(sql, params)) Then
                m_err.CheckExecIsOk(dba)
                Return False
            End If
            ' The commit happens before any log is written or stored file is removed, so a failure
            ' in the transaction leaves every file in place.
            If Not dba.CommitTrans() Then
                m_err.CheckExecIsOk(dba)
                Return False
            End If
            If (Not bNoTran) Then
                log = NewLogEntry()
            End If
            ' Each document adds its delete record to the shared log and then removes its physical
            ' file from its repository. This happens after the commit, so a failure here cannot
            ' undo the database delete.
            For Each doc In docs.List
                doc.SaveLogInDelete(log)
                doc.DeleteDocFileInStore(doc.repositoryId, doc.phyurl)
            Next
            If Not bNoTran Then
                log.Save()
            End If
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(kCesErrDmFolderFnDelete, e.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 判断文件夹及其子文件夹下是否有已检出的doc
    ''' </summary>
    ''' <param name="pathId">folder path_id</param>
    Public Function HasCheckedOutDoc(ByVal pathId As String, ByRef ret As Boolean) As Boolean
        Try
            ' Set to True before the query, so a caller that ignores the False return still sees
            ' the folder as having checked-out documents.
            ret = True
            Dim params As New cESParams

            params.SetInt(0, "STATE", CESENUM_DMDOC_STATE.kDmDocStateCheckedout)
            ' The prefix pattern covers the folder and all its subfolders in the ES_V_DMDOC view,
            ' in the same way as the pattern Delete uses.
            params.SetText(1, "PATH_ID", pathId & "%", False, False, "like")
            Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable("ES_V_DMDOC", "1", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False
            ' Any matching row is enough; the query selects a constant, and only whether the
            ' result is empty matters.
            ret = Not rs.eof

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(kCesErrDmFolderFnHasCheckedOutDoc, e.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 根目录
    ''' </summary>
    ''' <param name="name">根目录名称</param>
    ''' <param name="dba">IDBAccessor</param>
    Public Function NewRoot(ByVal name As String, ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        Try
            m_err.Reset()
            ' Omitting the id resets it to 0, so InitNewFolder allocates a new one and the parent
            ' stays 0, which makes this a root. Nothing is committed here, so the caller must
            ' commit on dba.
            Init(, name)
            Return InitNewFolder(dba)
        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(kCesErrDmFolderFnNewRoot, e.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 从一个RecordSet中得到文件夹的属性
    ''' </summary>
    ''' <param name="rs">记录集，必须包括所有的文件夹字段及filter中所用到的字段</param>
    ''' <remarks>只是属性的传值，不是赋值，必须在调用本函数前准备好recordset</remarks>
    Public Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
        ' The recordset must have all twelve columns named here, as the ES_V_DMFOLDER view
        ' supplies them. Only the current row is read, and a non-zero FOLDER_ID marks the object
        ' as stored.
        Init(rs.fieldsInt("FOLDER_ID"),
             rs.fieldsText("FOLDER_NAME"),
             rs.fieldsInt("PARENT_FOLDER_ID"),
             rs.fieldsText("PATH_ID"),
             rs.fieldsText("PATH_NAME"),
             rs.fieldsInt("FOLDER_LEVEL"),
             rs.fieldsText("PARENT_FOLDER_NAME"),
             rs.fieldsText("PARENT_PATH_ID"),
             rs.fieldsText("PARENT_PATH_NAME"),
             rs.fieldsInt("REPOSITORY_ID"),
             rs.fieldsText("REPOSITORY_NAME"),
             rs.fieldsInt("INHERIT_SUPER"))
    End Sub

    ''' <summary>
    ''' 从一个RecordSet中得到当前用户对folder的权限属性
    ''' </summary>
    ''' <param name="rs">记录集，必须包括所有的字段</param>
    ''' <remarks>只是属性的传值，不是赋值，必须在调用本函数前准备好recordset</remarks>
    Public Sub SetUseAuthFromRs(ByVal rs As CLDBCommon.IESRecordset)
        _useAuth.SetPropFromRs(rs)
    End Sub

    Friend Sub setUseAuth(ByVal firstFlag As Boolean, ByVal secondFlag As Boolean)
        ' Sets the first two flags from the arguments and fixes the other three, replacing the
        ' values of the current _useAuth instance.
        _useAuth.Init(firstFlag, secondFlag, True, True, False)
    End Sub

    ''' <summary>
    ''' 检查文件夹的名称在一级目录下是唯一的
    ''' </summary>
    Public Function CheckNameIsUnique() As Boolean
        Try
            Dim params As New CLDBCommon.cESParams
            Dim pIdx As Integer = -1
            Dim fname As String = _folderName '文件夹名称
            Dim rs As CLDBCommon.IESRecordset = Nothing
            ' Builds the query step by step. For a new folder named "A" under parent 7 it becomes
            ' "... FOLDER_NAME=? and PARENT_FOLDER_ID=?" with parameters 0 and 1. For a stored
            ' folder " and FOLDER_ID<>? " is added as parameter 2, so the folder does not clash
            ' with itself.
            Dim sql As String = "select 1 from ES_DMFOLDER where FOLDER_NAME=?"

            pIdx += 1
            params.SetText(pIdx, "FOLDER_NAME", fname)
            ' A parent id of 0 or less is matched with IS NULL, so root folders are only compared
            ' with other roots.
            If _parentFolderId > 0 Then

                sql += " and PARENT_FOLDER_ID=?"

                pIdx += 1
                params.SetInt(pIdx, "PARENT_FOLDER_ID", _parentFolderId)
            Else
                sql += " and PARENT_FOLDER_ID IS NULL"
            End If
            If (Not m_bExistsDb) Then
                rs = m_oDba.ExecQuery(sql, params)
            Else
                sql += " and FOLDER_ID<>? "

                pIdx += 1
                params.SetInt(pIdx, "FOLDER_ID", _folderId)
                rs = m_oDba.ExecQuery(sql, params)
            End If
            If Not m_err.CheckExecIsOk(m_oDba) Then
                Return False
            End If
            ' A duplicate sets kCesErrDmFolderNameExists with the name put into the resource
            ' message and returns False. False also comes back on a query failure, so callers need
            ' m_err to tell the two apart.
            If (rs.rowCount > 0) Then '名字重复
                m_err.SetError(kCesErrDmFolderNameExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1006"), fname), ToString())
                Return False
            Else
                Return True
            End If

        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(kCesErrDmFolderFnCheckNameIsUnique, e.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 取文件夹的权限列表
    ''' </summary>
    Public Function GetAuthOnDesign() As Boolean
        Try
            m_err.Reset()
            ' The permission list is created on first use with this folder's connection state.
            EnsureAuth()
            If Not _auth.getDmFolderAuthList(_folderId) Then
                m_err.CheckExecIsOk(_auth)
                Return False
            End If
            Dim n As Integer = _auth.Count
            ' Only the stored value 1 counts as inheriting; every other value of _inheritSuper
            ' means the folder keeps its own permissions only.
            _auth.isInheritance = (_inheritSuper = 1)
            ' The first load is always done with False. A second load with True follows only when
            ' inheritance is on.
            If (Not _auth.getDmFolderAuthListInForlder(_folderId, False)) Then
                m_err.CheckExecIsOk(_auth)
                Return False
            End If
            If (_auth.isInheritance) Then
                If Not IsRoot Then
                    _auth.isInheritance = True
                End If
                If (Not _auth.getDmFolderAuthListInForlder(_folderId, True)) Then
                    m_err.CheckExecIsOk(_auth)
                    Return False
                End If
            End If
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(kCesErrDmFolderFnGetAuthOnDesign, e.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 取文件夹的使用者权限
    ''' </summary>
    Public Function GetUseAuth(ByRef useAuth As DmFolderUseAuth, ByVal userId As Integer, Optional ByVal folderId As Integer = 0) As Boolean
        Try
            m_err.Reset()
            ' A folderId of 0 means this folder, so the same call can also ask about another
            ' folder by id.
            If (folderId = 0) Then
                folderId = _folderId
            End If
            EnsureAuth()
            If Not _auth.getDmUserAuthInFolder(useAuth, userId, folderId) Then
                m_err.CheckExecIsOk(_auth)
                Return False
            End If
            ' A successful result is also kept as this folder's useAuth property, even when
            ' another folderId was queried.
            _useAuth = useAuth
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(kCesErrDmFolderFnGetUseAuth, e.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 保存文件夹的权限
    ''' </summary>
    Public Function SaveAuth() As Boolean
        Try
            m_err.Reset()
            ' _auth is not created here, so GetAuthOnDesign, GetUseAuth or the auth setter must
            ' have set it first; otherwise the null reference is caught below and reported as
            ' kCesErrDmFolderFnSaveAuth.
            If (Not _auth.setAuthListInFolder(_folderId, Nothing, _inheritSuper)) Then
                m_err.CheckExecIsOk(_auth)
                Return False
            End If
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(kCesErrDmFolderFnSaveAuth, e.Message)
        End Try
        Return False
    End Function

    'v4.1
    Public Function checkHasCheckOut() As Boolean
        Dim rs As CLDBCommon.IESRecordset
        Try
            Dim params As New CLDBCommon.cESParams()
            rs = Nothing
            ' Counts documents with STATE 1 in any folder whose PATH_ID contains this id between
            ' dots. For id 8 that matches ".3.8." and ".3.8.15.", but not ".3.80.".
            Dim sql As String = "select count(*) from ES_DMDOC where STATE = 1 and FOLDER_ID in (select FOLDER_ID from ES_DMFOLDER where PATH_ID like '%." & _folderId & ".%')"
            rs = m_oDba.ExecQuery(sql, params)
            ' Returns True only for a non-zero count. A query error also ends in False, with the
            ' error kept in m_err.
            If rs.fieldsInt(0) = 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            m_err.SetError(kCesErrDmForlderCheckHasCheckOut, ex.Message)
        End Try
        Return False
    End Function

#End Region


#Region "Private Member"
    Private _folderId As Integer
    Private _folderName As String
    Private _parentFolderId As Integer
    Private _pathId As String
    Private _pathName As String
    ''' <summary>
    ''' Stays 0 until loaded. InitNewFolder writes 1 regardless, and the path procedure is then run
    ''' on the new row.
    ''' </summary>
    Private _folder_level As Integer = 0
    Private _inheritSuper As Integer '4.2
    Private _parentFolderName As String
    Private _parentPathId As String
    Private _parentPathName As String
    Private _repository_id As Integer
    Private _repository_name As String
    Private _auth As DmAuthList
    ''' <summary>
    ''' New folders and folders never checked start with full rights in this object, until a
    ''' permission load replaces them.
    ''' </summary>
    Private _useAuth As New DmFolderUseAuth(True, True, True, True) '缺省对文件夹有完全权限
    ''' <summary>
    ''' Holds the criteria GetFolder turns into query parameters; GetOne keeps exactly one in it.
    ''' </summary>
    Private _filters As New BoFilters(Of CESENUM_DMFOLDER_FILTER)
    ''' <summary>
    ''' The name as last given to Init, compared with _folderName in SaveLogAfterSave to tell a
    ''' rename apart from another update.
    ''' </summary>
    Private _oldFolderName As String

#End Region  '----Private

#Region "Private function"
    ''' <summary>
    ''' 取文件夹对象
    ''' </summary>
    Private Function GetFolder() As Boolean
        Try
            m_err.Reset()
            Dim params As New CLDBCommon.cESParams
            ' sql only ends up as the text of the not-found error. Each filter replaces it with
            ' the resource message formatted with that filter's value.
            Dim sql As String = ResourceExternal.LoadResString("R1033")
            Dim idx As Integer = -1
            If (_filters.count > 0) Then
                Dim i As Integer
                For i = 0 To _filters.count - 1
                    Dim m_filter As BoFilters(Of CESENUM_DMFOLDER_FILTER).BoFilter
                    m_filter = _filters.Item(i)
                    sql = m_err.GetErrMsg(ResourceExternal.LoadResString("R1034"), m_filter.v) '过滤条件值
                    Select Case m_filter.filterType
                        Case CESENUM_DMFOLDER_FILTER.kFilterFolderId
                            ' The parameter index grows only for known filter types, so the
                            ' indexes stay dense from 0 whatever the order of the filters.
                            idx += 1
                            params.SetInt(idx, "FOLDER_ID", CInt(m_filter.v))
                        Case CESENUM_DMFOLDER_FILTER.kFilterPathId
                            idx += 1
                            params.SetText(idx, "PATH_ID", CStr(m_filter.v))
                        Case CESENUM_DMFOLDER_FILTER.kFilterPathName
                            idx += 1
                            params.SetText(idx, "PATH_NAME", CStr(m_filter.v))
                    End Select
                Next
            End If
            ' Every column is read from the ES_V_DMFOLDER view, which supplies the parent and
            ' repository names that the table insert does not write.
            Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable("ES_V_DMFOLDER", "*", params)
            If Not m_err.CheckExecIsOk(m_oDba, ToString()) Then
                Return False
            End If
            If (rs.eof) Then
                m_err.SetError(kCesErrDmFolderNotExists, sql)
                Return False
            End If

            ' Only the first returned row is used; any further matches are ignored.
            SetPropFromRs(rs)
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch e As Exception
            m_err.SetError(20002, e.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' create a new Folder
    ''' </summary>
    ''' <param name="dba">IDBAccessor</param>
    Private Function InitNewFolder(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        ' A preset id is kept. Only 0 takes a new id from the system sequence, read through m_oDba
        ' even when another accessor is passed in.
        If (_folderId = 0) Then
            _folderId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.kSysIdDmFolderId)
            If Not m_err.CheckExecIsOk(DBPub) Then
                Return False
            End If
        End If
        Dim params As New CLDBCommon.cESParams
        Dim pIndex As Integer = -1

        pIndex += 1
        params.SetInt(pIndex, "FOLDER_ID", _folderId)

        pIndex += 1
        params.SetText(pIndex, "FOLDER_NAME", _folderName)

        pIndex += 1
        ' The extra argument is True only for a root, matching CheckNameIsUnique, which looks for
        ' root siblings with PARENT_FOLDER_ID IS NULL.
        params.SetInt(pIndex, "PARENT_FOLDER_ID", _parentFolderId, (_parentFolderId = 0))

        pIndex += 1
        params.SetInt(pIndex, "FOLDER_LEVEL", 1)

        If (Not dba.InsertTable("ES_DMFOLDER", params)) Then
            m_err.CheckExecIsOk(dba, ToString())
            Return False
        End If
        ' The insert writes only id, name, parent and level. The procedure then computes the path
        ' columns, which is why Save reloads the row afterwards.
        If (Not writeFolderPathToDb(_folderId, dba)) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' update Folder info
    ''' </summary>
    ''' <param name="dba">IDBAccessor</param>
    Friend Function UpdateFolder(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        Dim pIndex = -1

        Dim params As New CLDBCommon.cESParams
        pIndex += 1
        params.SetText(pIndex, "FOLDER_NAME", _folderName)

        pIndex += 1
        params.SetInt(pIndex, "PARENT_FOLDER_ID", _parentFolderId, (_parentFolderId = 0))

        pIndex += 1
        params.SetText(pIndex, "PATH_ID", _pathId)

        pIndex += 1
        params.SetText(pIndex, "PATH_NAME", _pathName)

        pIndex += 1
        params.SetInt(pIndex, "FOLDER_LEVEL", _folder_level)

        Dim condParams As New cESParams
        condParams.SetInt(0, "FOLDER_ID", _folderId)

        ' The return value is not read; success is judged by CheckExecIsOk on the accessor.
        dba.UpdateTable("ES_DMFOLDER", params, condParams)
        If Not m_err.CheckExecIsOk(dba) Then
            Return False
        End If
        ' The path is rebuilt after every update, so a changed name or parent reaches PATH_NAME
        ' and PATH_ID even when the fields were not set by hand.
        If (Not writeFolderPathToDb(_folderId, dba)) Then
            Return False
        End If
        Return True
    End Function

    Private Function writeFolderPathToDb(ByVal folderId As Integer, ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        Dim idx As Integer
        Dim params As New cESParams

        idx = -1

        idx += 1
        params.SetInt(idx, "FOLDER_ID", folderId)

        idx += 1
        ' The backslash is passed to the procedure as the separator for the path it rebuilds.
        params.SetText(idx, "splitChar", "\")

        ' SQL Server runs the procedure with exec; every other DBMS gets the call syntax with the
        ' arguments in parentheses.
        Dim sql As String = "exec ES_p_AdjustDmFolderPath ?,?"
        If (Not dba.DBMSType = DBMSTypes.kMSSqlServer) Then
            sql = "call ES_p_AdjustDmFolderPath (?,?)"
        End If
        If (Not dba.ExecSql(sql, params)) Then
            m_err.CheckExecIsOk(dba)
            Return False
        End If
        Return True
    End Function

    Private Sub EnsureAuth()
        If (_auth Is Nothing) Then
            _auth = New DmAuthList(m_oConnState)
        End If
    End Sub

    Private Function HasAuth() As Boolean
        ' Uses a new list and a full-rights default rather than the shared _auth or _useAuth, so
        ' the check does not change this folder's cached permissions.
        Dim auth As DmAuthList = New DmAuthList(m_oConnState)
        Dim dmUseAuth As DmFolderUseAuth = New DmFolderUseAuth(True, True, True, True)
        If (Not auth.getDmUserAuthInFolder(dmUseAuth, m_oConnState.loginInfo.userId, _folderId)) Then '查询文件夹权限 
            m_err.CheckExecIsOk(auth)
            Return False
        End If
        If Not dmUseAuth.canDelete Then
            m_err.SetError(kCesErrDmFolderNoWriteAuth, m_err.GetErrMsg(ResourceExternal.LoadResString("R1035"), _folderName))
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' 增加一个日志实例，存盘后，文件夹ID和路径才有值
    ''' </summary>
    Private Sub SaveLogAfterSave()
        Dim log As DmLog
        log = New DmLog(m_oConnState)
        Dim logRemark As String
        Dim docPathId As String
        If Not m_bExistsDb Then
            ' Works out the new folder's path from the parent's. A parent path ".5." with id 12
            ' gives ".5.12.", and a root with no parent path gives ".12.".
            docPathId = CStr(IIf(String.IsNullOrEmpty(_parentPathId), ".", _parentPathId)) & _folderId.ToString & "."
            log.SaveNewLog(ResourceExternal.LoadResString("R1036"), "", _folderId, CESENUM_DMLOG_OBJTYPE.kObjIsFolder, CESENUM_DMLOG_OPTYPE.kDmLogOpInsert, m_err.GetErrMsg(ResourceExternal.LoadResString("R1037"), _folderName, _parentPathName), _repository_id, docPathId)
        Else '有做环境检查,此不用再检查
            logRemark = ResourceExternal.LoadResString("R1038")
            ' The extra rename text is added only when the name differs from the one loaded. The
            ' combined message is then filled with the current path name and folder name.
            If _folderName <> _oldFolderName Then
                logRemark = logRemark + ResourceExternal.LoadResString("R1039")
            End If
            logRemark = m_err.GetErrMsg(logRemark, _pathName, _folderName)
            log.SaveNewLog(ResourceExternal.LoadResString("R1040"), "", _folderId, CESENUM_DMLOG_OBJTYPE.kObjIsFolder, CESENUM_DMLOG_OPTYPE.kDmLogOpUpdate, logRemark, _repository_id, _pathId)
        End If


    End Sub

    ''' <summary>
    ''' 添加日志实例
    ''' </summary>
    Private Function NewLogEntry(Optional ByVal remark As String = "") As DmLog
        Dim log As New DmLog(m_oConnState)
        ' Builds the delete record with the folder's name, path and repository. Delete saves it
        ' after each deleted document has added its own entry.
        log.NewLog(ResourceExternal.LoadResString("R1041"), remark, _folderId, CESENUM_DMLOG_OBJTYPE.kObjIsFolder, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete, m_err.GetErrMsg(ResourceExternal.LoadResString("R1042"), _folderName, _pathName), _repository_id, _pathId)
        Return log
    End Function
#End Region  '-----Private  


End Class

End Namespace
