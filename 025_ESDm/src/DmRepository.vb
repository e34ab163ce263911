' Maps one row of the ES_DMREPOSITORY table to an object that also manages the repository's
' storage directories through the NfsWrapper singleton, its root DmFolder node, its manager list
' in DmAuthList and its DmLog entries. GetOne or SetPropFromRs load the fields through Init, which
' also records whether the row exists and the name as loaded. Save then picks Add or Update from
' that flag, commits the inherited m_oDba transaction and writes a log. Delete removes the row and
' the folder node, renames the storage directory and repoints history rows before it commits. The
' backup and copy methods first total document sizes with GetFilesInfo and GetHistorySpace, then
' compare that total with the free disk space the file server reports before they ask NfsWrapper
' to copy.
Option Strict Off
Option Explicit On

Imports CLDBCOMMON
Imports CDBNS30
Imports ESCORE

Public Class DmRepository
	Inherits Bo
	Implements IBoHasKey
	
	''' <summary>
	''' Zero means there is no row yet. Init derives m_bExistsDb from this value, and Add asks DBPub
	''' for a new id only while it is zero.
	''' </summary>
	Private m_iRepositoryId As Integer
	Private m_iFolderId As Integer
	Private m_sName As String
	Private m_sServer As String
    Private m_iPort As Integer
    ''' <summary>
    ''' Defaults to an empty string rather than Nothing, a rule the WinUser and WinUserPwd setters
    ''' also keep, so the value can go straight into SQL parameters and NFS calls.
    ''' </summary>
    Private m_sWinUser As String = ""
    ''' <summary>
    ''' Holds the password in its stored form. It is written to the table and passed to NfsWrapper
    ''' unchanged, and only WinUserPwdDecrypted turns it back using the class key.
    ''' </summary>
    Private m_sWinUserPwd As String = ""
    Private m_sPhypath As String
    Private m_sRepositoryDesc As String = ""
    Private m_iCreatorId As Integer
    Private m_sCreatorName As String
    Private m_dCreateTime As Date
    Private m_bHistoryPart As Integer
    Private m_iHistoryRecords As Integer
    ''' <summary>
    ''' Persisted as the integer 1 or 0 in the ClearTempFile column, and SetPropFromRs treats only 1
    ''' as True.
    ''' </summary>
    Private m_bClearTempFile As Boolean

    '辅助成员
    Private m_oFolder As DmFolder
    ''' <summary>
    ''' Name as last loaded or saved. Update compares against it to decide whether the root folder
    ''' must be renamed, and NewLogSave uses it in the update message.
    ''' </summary>
    Private m_sOldName As String
    ''' <summary>
    ''' These two are filled only by GetFilesInfo. Init resets the count to 0 and the size text to
    ''' "0 Bytes", so they read as empty until that query runs.
    ''' </summary>
    Private m_iFileNum As Integer = 0
    Private m_sFileSize As String = ""
	
	''' <summary>
	''' Only hands the connection to the base class. Unlike the other constructor it skips Init, so
	''' the fields keep their declared initial values.
	''' </summary>
	Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
		MyBase.New(connState, otherDb)
    End Sub

    ''' <summary>
    ''' Builds a detached object from plain values. Passing a nonzero repository_id makes Init mark
    ''' the object as already stored, so a later Save takes the update path.
    ''' </summary>
    Public Sub New(Optional ByVal repository_id As Integer = 0, Optional ByVal folder_id As Integer = 0, Optional ByVal name As String = "", Optional ByVal server As String = "", Optional ByVal port As Integer = 0, Optional ByVal winUser As String = "", Optional ByVal winUserPwd As String = "", Optional ByVal phypath As String = "", Optional ByVal repository_desc As String = "", Optional ByVal creator_id As Integer = 0, Optional ByVal creator_name As String = "", Optional ByVal create_time As Date = #1/1/1900#, Optional ByVal history_part As Integer = 0, Optional ByVal history_records As Integer = 0, Optional ByVal clear_tempfile As Boolean = False)
        Init(repository_id, folder_id, name, server, port, winUser, winUserPwd, phypath, repository_desc, creator_id, creator_name, create_time, history_part, history_records, clear_tempfile)
    End Sub

    ''' <summary>
    ''' Shared by the constructor and SetPropFromRs. It overwrites every data field and resets the
    ''' file statistics, so calling it again discards any earlier GetFilesInfo results.
    ''' </summary>
    Public Sub Init(Optional ByVal repository_id As Integer = 0, Optional ByVal folder_id As Integer = 0, Optional ByVal name As String = "", Optional ByVal server As String = "", Optional ByVal port As Integer = 0, Optional ByVal winUser As String = "", Optional ByVal winUserPwd As String = "", Optional ByVal phypath As String = "", Optional ByVal repository_desc As String = "", Optional ByVal creator_id As Integer = 0, Optional ByVal creator_name As String = "", Optional ByVal create_time As Date = #1/1/1900#, Optional ByVal history_part As Integer = 0, Optional ByVal history_records As Integer = 0, Optional ByVal clear_tempfile As Boolean = False)
        m_iRepositoryId = repository_id
        m_iFolderId = folder_id
        m_sName = name
        m_sServer = server
        m_iPort = port
        m_sWinUser = winUser
        m_sWinUserPwd = winUserPwd
        m_sPhypath = phypath
        m_sRepositoryDesc = repository_desc
        m_iCreatorId = creator_id
        m_sCreatorName = creator_name
        m_dCreateTime = create_time
        m_bHistoryPart = history_part
        m_iHistoryRecords = history_records
        ' A repository id of 0 means not yet inserted. For example, Init(5, ...) sets m_bExistsDb
        ' to True, and Save will then run Update for id 5.
        m_bExistsDb = Not (m_iRepositoryId = 0)

        ' Snapshot of the loaded name, compared later in Update and NewLogSave to detect a rename.
        m_sOldName = m_sName
        m_iFileNum = 0
        m_sFileSize = "0 Bytes"
        m_bClearTempFile = clear_tempfile
    End Sub

    ''' <summary>
    ''' Exposes the repository id, boxed as Object, as the key that IBoHasKey requires.
    ''' </summary>
    Public ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            Key = m_iRepositoryId
        End Get
    End Property

    Public Property repositoryId() As Integer
        Get
            repositoryId = m_iRepositoryId
        End Get
        Set(ByVal Value As Integer)
            m_iRepositoryId = Value
        End Set
    End Property

    Public Property folderId() As Integer
        Get
            folderId = m_iFolderId
        End Get
        Set(ByVal Value As Integer)
            m_iFolderId = Value
        End Set
    End Property

    Public Property name() As String
        Get
            name = m_sName
        End Get
        Set(ByVal Value As String)
            m_sName = Value
        End Set
    End Property

    Public Property server() As String
        Get
            server = m_sServer
        End Get
        Set(ByVal Value As String)
            m_sServer = Value
        End Set
    End Property

    Public Property port() As Integer
        Get
            port = m_iPort
        End Get
        Set(ByVal Value As Integer)
            m_iPort = Value
        End Set
    End Property

    Public Property WinUser() As String
        Get
            Return m_sWinUser
        End Get
        Set(ByVal value As String)
            ' Nothing is turned into an empty string, so the field keeps the non-null rule set by
            ' its initializer.
            If value Is Nothing Then
                value = ""
            End If
            m_sWinUser = value
        End Set
    End Property

    Public Property WinUserPwd() As String
        Get
            Return m_sWinUserPwd
        End Get
        Set(ByVal value As String)
            ' Same non-null rule as WinUser. The value is stored exactly as given, with no
            ' encryption here; EncrpytWinUserPwd is the shared helper that produces the form
            ' WinUserPwdDecrypted reads back.
            If value Is Nothing Then
                value = ""
            End If
            m_sWinUserPwd = value
        End Set
    End Property
    ''' <summary>
    ''' Decrypts the stored password on each read, using DecryptMessage and the class constant key;
    ''' the result is not cached.
    ''' </summary>
    Public ReadOnly Property WinUserPwdDecrypted() As String
        Get
            Return DecrpytWinUserPwd(m_sWinUserPwd)
        End Get
    End Property

    Public Property phyPath() As String
        Get
            phyPath = m_sPhypath
        End Get
        Set(ByVal Value As String)
            m_sPhypath = Value
        End Set
    End Property

    Private Const cstWinUserPwdKey As String = "<WIN_USER_PWD_KEY>"

    ''' <summary>
    ''' Shared, so callers can encrypt a password before assigning WinUserPwd. It uses the same key
    ''' constant as DecrpytWinUserPwd, so the two must stay paired.
    ''' </summary>
    Public Shared Function EncrpytWinUserPwd(ByVal v As String) As String
        Return EncryptMessage(v, cstWinUserPwdKey)
    End Function
    ''' <summary>
    ''' Friend scope keeps decryption inside this assembly; outside code gets the plain value only
    ''' through WinUserPwdDecrypted.
    ''' </summary>
    Friend Shared Function DecrpytWinUserPwd(ByVal v As String) As String
        Return DecryptMessage(v, cstWinUserPwdKey)
    End Function


    Public Property desc() As String
        Get
            desc = m_sRepositoryDesc
        End Get
        Set(ByVal Value As String)
            m_sRepositoryDesc = Value
        End Set
    End Property

    Public Property creatorId() As Integer
        Get
            creatorId = m_iCreatorId
        End Get
        Set(ByVal Value As Integer)
            m_iCreatorId = Value
        End Set
    End Property

    Public Property creatorName() As String
        Get
            creatorName = m_sCreatorName
        End Get
        Set(ByVal Value As String)
            m_sCreatorName = Value
        End Set
    End Property

    Public Property createTime() As Date
        Get
            createTime = m_dCreateTime
        End Get
        Set(ByVal Value As Date)
            m_dCreateTime = Value
        End Set
    End Property

    Public ReadOnly Property fileNum() As Integer
        Get
            Return m_iFileNum
        End Get
    End Property
    Public ReadOnly Property fileSize() As String
        Get
            Return m_sFileSize
        End Get
    End Property

    Public Property historyPart() As Integer
        Get
            Return m_bHistoryPart
        End Get

        Set(ByVal Value As Integer)
            m_bHistoryPart = Value
        End Set
    End Property

    Public Property historyRecords() As Integer
        Get
            Return m_iHistoryRecords
        End Get

        Set(ByVal Value As Integer)
            m_iHistoryRecords = Value
        End Set
    End Property

    Public Property clearTempFile() As Boolean
        Get
            Return m_bClearTempFile
        End Get
        Set(ByVal Value As Boolean)
            m_bClearTempFile = Value
        End Set
    End Property


    ''' <summary>
    ''' Connects the base database access first, then the NfsWrapper singleton with the same
    ''' connection state, because Save, Delete and the copy methods use both.
    ''' </summary>
    Public Overloads Overrides Function Connect(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "") As Boolean
        If Not MyBase.Connect(connState, otherDb) Then
            Return False
        End If

        ' A failed NFS connect returns False only when CheckExecIsOk finds an error recorded on
        ' the wrapper. Otherwise control falls through to True.
        If Not NfsWrapper.Instance.Connect(connState) AndAlso Not m_err.CheckExecIsOk(NfsWrapper.Instance, "") Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Inserts or updates inside the inherited m_oDba transaction and commits only here. Add and
    ''' Update do not commit, so a failing Add or Update returns before the commit is reached.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()

            ' m_bExistsDb and m_sOldName are updated only after NewLogSave, which still needs them
            ' to know whether this was an insert or an update.
            If Not m_bExistsDb Then
                ' Add checks the path, creates the directories, assigns an id if needed, creates
                ' the root folder, inserts the row and registers the creator as manager.
                If Not Add(m_oDba) Then
                    Return False
                End If
            Else
                ' Before updating, the stored server, port and credentials are probed with a
                ' getSpace call. An unreachable server stops the save before any SQL runs.
                If Not checkRemoteValid() Then
                    Return False
                End If

                '目前只是更新一些和本文档库用户有关的属性，
                If Not Update(m_oDba) Then
                    Return False
                End If
            End If

            ' A commit failure is recorded through CheckExecIsOk, and no log is written.
            If Not m_oDba.CommitTrans Then
                '记录
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If

            ' The log is written only after a successful commit, through a new DmLog built on the
            ' same connection state.
            NewLogSave()
            m_bExistsDb = True
            ' Resetting the old name means a second Save without changes logs no rename and skips
            ' the folder rename in Update.
            m_sOldName = m_sName

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmRepositoryFnSave, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Loads one row by id. On success every field is replaced through SetPropFromRs, so
    ''' m_bExistsDb becomes True for any nonzero id.
    ''' </summary>
    Public Function GetOne(ByVal repoId As Integer) As Boolean
        Try
            m_err.Reset()

            Dim oParamSet As New cESParams
            oParamSet.SetInt(0, "REPOSITORY_ID", repoId)

            Dim rs As IESRecordset
            ' Selects all columns filtered by REPOSITORY_ID, and only the current row is read.
            rs = m_oDba.SelectTable("ES_DMREPOSITORY", "*", oParamSet)
            If Not m_err.CheckExecIsOk(m_oDba) Then
                Return False
            End If

            ' When no row matches, a not-exists error is reported with the requested id filled
            ' into resource text R1043, and the object's fields are left unchanged.
            If rs.eof Then
                m_err.SetError(kCesErrDmRepositoryGetOneNotExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1043"), repoId))
                Return False
            End If

            SetPropFromRs(rs)

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmRepositoryFnGetOne, ex.Message)
        End Try

        Return False
    End Function

    '功能: 保存文档库的用户
    '参数: userIds 分号分割的用户id串
    '返回: true 成功
    '     false 失败，存储错误号在 m_oErr 中
    Public Function SaveManager(ByVal userIds As String) As Boolean
        ' Delegates to DmAuthList for this repository id without passing m_oDba, unlike Add, which
        ' passes its open accessor. Any DmAuthList failure is copied into m_err.
        Try
            m_err.Reset()

            Dim oAuthList As New DmAuthList(m_oConnState)
            If Not oAuthList.SaveManager(m_iRepositoryId, userIds) Then
                m_err.CheckExecIsOk(oAuthList)
                Return False
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmRepositoryFnSaveManager, ex.Message)
        End Try

        Return False
    End Function

    '功能: 取文档库的用户
    '参数: userIds, userNames:分号分割的用户id,用户名串
    '返回: true 成功，false 失败，存储错误号在 m_oErr 中
    Public Function GetManager(ByRef userIds As String, ByRef userNames As String) As Boolean
        ' Fills the ByRef userIds and userNames from DmAuthList for the current repository id. On
        ' failure the DmAuthList error is copied into m_err and False is returned.
        Try
            m_err.Reset()

            Dim oAuthList As New DmAuthList(m_oConnState)
            If Not oAuthList.GetManager(m_iRepositoryId, userIds, userNames) Then
                m_err.CheckExecIsOk(oAuthList)
                Return False
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmRepositoryFnGetManager, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Deletion order: load the root folder, delete the repository row, build an unsaved delete
    ''' log, delete the folder node with the same accessor and log, save the log, rename the storage
    ''' directory, repoint history rows, then commit.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim bRet As Boolean = False
        Try
            m_err.Reset()

            ' The root folder is loaded first because its Delete call later needs the folder
            ' object. If it cannot be found, nothing is deleted.
            m_oFolder = New DmFolder(m_oConnState)
            If Not m_oFolder.GetOne(m_iFolderId, CESENUM_DMFOLDER_FILTER.kFilterFolderId) Then
                m_err.CheckExecIsOk(m_oFolder)
                Return False
            End If

            '再删除文档库 DB
            Dim oParamSet As New cESParams
            ' This REPOSITORY_ID parameter set is reused later as the WHERE clause for the
            ' ES_DMDOC_HISTORY update.
            oParamSet.SetInt(0, "REPOSITORY_ID", m_iRepositoryId, False)
            m_oDba.DeleteTable("ES_DMREPOSITORY", oParamSet)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False

            '记录
            Dim obLog As DmLog
            ' NewLog only builds the entry. The folder delete below also receives it, and it is
            ' saved only after that delete succeeds.
            obLog = NewLogDelete()

            '删除目录节点
            If Not m_oFolder.Delete(m_oDba, obLog) Then
                m_err.CheckExecIsOk(m_oFolder)
                Return False
            End If
            ' From here bRet is True, so a failure in the rename, the history update or the commit
            ' still returns True, with the error recorded in m_err.
            bRet = True

            obLog.Save()

            '再重命名目录，这样是为了：
            '1) 下次可创建同名的文档库
            '2) 避免不在DB中的文档占用宝贵的物理存储空间
            Dim oRand As New Random()
            ' The new directory name joins phypath, "_history_", the current tick count and a
            ' random number from 0 to 98. For example, D:\repo\A becomes
            ' D:\repo\A_history_<ticks>_57.
            Dim sNewPath As String = m_sPhypath & "_history_" & Now.Ticks.ToString() & "_" & oRand.Next(99).ToString()
            If Not NfsWrapper.Instance.RenameFolder(repositoryId, "", sNewPath) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return bRet
            End If
            ' The object now carries the renamed path, which is also written into every history
            ' row of this repository below.
            m_sPhypath = sNewPath

            '更新所有文档库下文档历史的文档库物理路径
            Dim oDaParam As New cESParams
            oDaParam.SetText(0, "REPOSITORY_PHYPATH", sNewPath)
            ' Sets REPOSITORY_PHYPATH on all ES_DMDOC_HISTORY rows whose REPOSITORY_ID matches,
            ' reusing the WHERE parameters built for the row delete.
            If Not m_oDba.UpdateTable("ES_DMDOC_HISTORY", oDaParam, oParamSet) Then
                m_err.CheckExecIsOk(m_oDba)
                Return bRet
            End If

            '提交
            If Not m_oDba.CommitTrans() Then
                '记录
                m_err.CheckExecIsOk(m_oDba)
                Return bRet
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmRepositoryFnDelete, ex.Message)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Reads the columns by name into Init, so the object ends with m_bExistsDb set from the id and
    ''' the loaded name kept as the old name.
    ''' </summary>
    Public Sub SetPropFromRs(ByVal rs As IESRecordset)
        ' The ClearTempFile integer becomes True only when it equals 1, and the password column is
        ' read in its stored form.
        Init(rs.fieldsInt("REPOSITORY_ID"), rs.fieldsInt("FOLDER_ID"), rs.fieldsText("NAME"), rs.fieldsText("SERVER"), rs.fieldsInt("PORT"), rs.fieldsText("WinUser"), rs.fieldsText("WinUserPWd"), rs.fieldsText("PHYPATH"), rs.fieldsText("REPOSITORY_DESC"), rs.fieldsInt("CREATOR_ID"), rs.fieldsText("CREATOR_NAME"), rs.fieldsDate("CREATE_TIME"), rs.fieldsInt("HistoryPart"), rs.fieldsInt("HistoryRecords"), rs.fieldsInt("ClearTempFile") = 1)
    End Sub

    ''' <summary>
    ''' Passes the REPOSITORY_ID column only when the row already exists. A new repository is
    ''' checked against all names, while a stored one is given its own id to exclude.
    ''' </summary>
    Public Function CheckNameIsUnique() As Boolean
        Return CheckAKIsUnique(m_sName, "ES_DMREPOSITORY", "NAME", IIf(m_bExistsDb, "REPOSITORY_ID", ""), m_iRepositoryId)
    End Function

    ''' <summary>
    ''' Rejects a path that nests with another repository's path on the same server, in either
    ''' direction or when equal. It does not call m_err.Reset, so an earlier error stays recorded
    ''' when it returns True.
    ''' </summary>
    Public Function CheckPhypathIsValid() As Boolean
        Try
            Dim sSql As String
            Dim params As New cESParams
            params.SetText(0, "SERVER", m_sServer)
            ' Parameter 1 feeds the first LIKE pattern and parameter 2 is the value tested against
            ' the stored patterns. Both append a backslash so that, for example, D:\docs does not
            ' match D:\docs2.
            params.SetText(1, "PHYPATH", m_sPhypath + "\%")
            params.SetText(2, "PHYPATH", m_sPhypath + "\")
            params.SetInt(3, "REPOSITORY_ID", m_iRepositoryId)

            ' Example with new path D:\docs: a stored D:\docs\a makes the first test, D:\docs\a\
            ' like D:\docs\%, true, and a stored D:\data fails both tests. With new path D:\docs\a
            ' and stored D:\docs, the second test, D:\docs\a\ like D:\docs\%, is true.
            sSql = "select 1 from ES_DMREPOSITORY where (SERVER=? and (PHYPATH+'\' like ? or ? like PHYPATH+'\%'))"
            ' Excludes this repository's own row; a new repository has id 0 here.
            sSql = sSql & " and REPOSITORY_ID<>?"

            Dim rs As IESRecordset = m_oDba.ExecQuery(sSql, params, Nothing)
            ' Any returned row means a conflict, and the error text R1044 is filled with the
            ' current path.
            If rs.rowCount = 0 Then
                Return True
            Else
                m_err.SetError(kCesErrDmRepositoryPhypathExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1044"), m_sPhypath), ToString)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmRepositoryFnCheckPhypathIsValid, ex.Message)
        End Try

        Return False
    End Function

    '功能: 获得文档库中的文件数和占用空间
    '参数: totalSize: 文档库占用空间
    '返回; 成功或失败
    Public Function GetFilesInfo(Optional ByRef totalSize As Long = 0) As Boolean
        ' Counts documents and sums their size parts in ES_DMDOC for this repository. It stores
        ' the count and the formatted size on the object and returns the combined total through
        ' totalSize.
        Try
            Dim rs As IESRecordset
            Dim params As New cESParams

            params.SetInt(0, "REPOSITORY_ID", m_iRepositoryId, False)

            Dim sSql As String
            sSql = "select count(*), "
            sSql = sSql & "sum(SIZE_G) as SIZE_G ,"
            sSql = sSql & "sum(SIZE_M) as SIZE_M ,"
            sSql = sSql & "sum(SIZE_B) as SIZE_B "
            sSql = sSql & " from ES_DMDOC"
            sSql = sSql & " where REPOSITORY_ID=?"

            rs = m_oDba.ExecQuery(sSql, params, Nothing)
            If Not m_err.CheckExecIsOk(m_oDba) Then
                Return False
            End If

            ' An empty result returns True and leaves the earlier count, size text and totalSize
            ' as they were.
            If rs.eof Then
                Return True
            End If

            m_iFileNum = rs.fieldsInt(0)
            ' Column 0 is the count and columns 1 to 3 are the SIZE_G, SIZE_M and SIZE_B sums,
            ' which Pubfunc.GetFileSizeSpec turns into display text.
            m_sFileSize = Pubfunc.GetFileSizeSpec(rs.fieldsInt(1), rs.fieldsInt(2), rs.fieldsInt(3))
            ' The parts combine as G*1024*1024 + M*1024 + B, with CLng applied first so the
            ' products are computed in Long. For G=2, M=3 and B=5 the total is 2097152 + 3072 + 5
            ' = 2100229.
            totalSize = CLng(rs.fieldsInt(1)) * 1024 * 1024 + CLng(rs.fieldsInt(2)) * 1024 + rs.fieldsInt(3)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDmRepositoryFnGetFilesInfo, ex.Message)
        End Try

        Return False
    End Function

    '功能: 获得文档库历史文档占用空间
    '参数: totalSize: 文档库占用空间
    '返回; 成功或失败
    Public Function GetHistorySpace(ByRef totalSize As Long) As Boolean
        ' Same size query as GetFilesInfo, but over ES_DMDOC_HISTORY and without a count, so it
        ' changes only totalSize and none of the object's fields.
        Try
            Dim rs As IESRecordset
            Dim params As New cESParams

            params.SetInt(0, "REPOSITORY_ID", m_iRepositoryId, False)

            Dim sSql As String
            sSql = "select "
            sSql = sSql & "sum(SIZE_G) as SIZE_G ,"
            sSql = sSql & "sum(SIZE_M) as SIZE_M ,"
            sSql = sSql & "sum(SIZE_B) as SIZE_B "
            sSql = sSql & " from ES_DMDOC_HISTORY"
            sSql = sSql & " where REPOSITORY_ID=?"

            rs = m_oDba.ExecQuery(sSql, params, Nothing)
            If Not m_err.CheckExecIsOk(m_oDba) Then
                Return False
            End If

            If rs.eof Then
                Return True
            End If

            ' Columns start at 0 here because no count column comes before the sums; the same
            ' G*1024*1024 + M*1024 + B formula applies.
            totalSize = CLng(rs.fieldsInt(0)) * 1024 * 1024 + CLng(rs.fieldsInt(1)) * 1024 + rs.fieldsInt(2)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20109, ex.Message)
        End Try

        Return  False
    End Function

    ''' <summary>
    ''' Checks that the target disk can hold the current documents, plus the history when WithHis is
    ''' True. It then asks NfsWrapper to back up the repository to Dir and, only on success, saves a
    ''' backup log.
    ''' </summary>
    Public Function BackUp( _
        ByVal Server As String, _
        ByVal Port As Short, _
        ByVal winUser As String, _
        ByVal winUserPwd As String, _
        ByVal Dir As String, _
        Optional ByVal WithHis As Boolean = False _
    ) As Boolean
        Try
            '1. 检查磁盘空间
            Dim totalSize As Long = 0
            If Not GetFilesInfo(totalSize) Then
                Return False
            End If
            ' With WithHis set, the history size is added to the document size. For example,
            ' 2100229 plus 1024 gives a required total of 2101253.
            If WithHis Then
                Dim totalHisSize As Long = 0
                If Not GetHistorySpace(totalHisSize) Then
                    Return false
                End If
                totalSize += totalHisSize
            End If

            Dim sDiskInfo As String = ""
            ' getSpace returns XML describing the disks of the given server. It is queried with
            ' the credentials passed in, not the repository's own.
            If Not NfsWrapper.Instance().getSpace(Server, Port, winUser, winUserPwd, sDiskInfo) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return false
            End If
            Dim xmlDoc As New Xml.XmlDocument
            ' Clearing XmlResolver stops LoadXml from resolving external entities or DTDs that the
            ' returned text refers to.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(sDiskInfo)
            ' The disk is matched by the first two characters of Dir, so E:\backup looks up disk
            ' E:. A missing disk leaves diskNode as Nothing, and the next line throws, which the
            ' generic Catch records as error 20109. A Dir shorter than two characters also throws
            ' here.
            Dim diskNode As Xml.XmlElement = xmlDoc.SelectSingleNode("//disk[@name = '" + Dir.Substring(0, 2) + "']")
            Dim freeSpace As Long = CLng(diskNode.GetAttribute("freeSpace"))
            ' freeSpace is divided by 1024 before it is compared with totalSize. With /, this is
            ' floating division, so a freeSpace of 4194304 gives 4096.0, which fails against a
            ' required 5000.
            If freeSpace / 1024 < totalSize Then
                m_err.SetError(kCesErrDmRepositoryLessSpace, m_err.GetErrMsg(ResourceExternal.LoadResString("R1060"), Dir), ToString)
                Return false
            End If

            ' The backup itself is requested only after the space check passes, using the
            ' repository id, target directory and history flag.
            If Not NfsWrapper.Instance.backRepository(m_iRepositoryId, Dir, WithHis) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If

            ' The log is built by NewLogBackUp and saved at once; the other copy methods write no
            ' log.
            NewLogBackUp(Dir).Save()

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20109, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Same space check as BackUp against the given server, then copyOnRepository copies on the
    ''' file server. No log is written.
    ''' </summary>
    Public Function CopyOnRemote( _
        ByVal Server As String, _
        ByVal Port As Short, _
        ByVal winUser As String, _
        ByVal winUserPwd As String, _
        ByVal Dir As String, _
        Optional ByVal WithHis As Boolean = False _
    ) As Boolean
        Try
            '1. 检查磁盘空间
            Dim totalSize As Long = 0
            If Not GetFilesInfo(totalSize) Then
                Return False
            End If
            If WithHis Then
                Dim totalHisSize As Long = 0
                If Not GetHistorySpace(totalHisSize) Then
                    Return false
                End If
                totalSize += totalHisSize
            End If

            Dim sDiskInfo As String = ""
            If Not NfsWrapper.Instance().getSpace(Server, Port, winUser, winUserPwd, sDiskInfo) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return false
            End If
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(sDiskInfo)
            Dim diskNode As Xml.XmlElement = xmlDoc.SelectSingleNode("//disk[@name = '" + Dir.Substring(0, 2) + "']")
            Dim freeSpace As Long = CLng(diskNode.GetAttribute("freeSpace"))
            If freeSpace / 1024 < totalSize Then
                m_err.SetError(kCesErrDmRepositoryLessSpace, m_err.GetErrMsg(ResourceExternal.LoadResString("R1060"), Dir), ToString)
                Return false
            End If

            If Not NfsWrapper.Instance.copyOnRepository(m_iRepositoryId, Dir, WithHis) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20109, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Space is checked on LocalHost at port 7778, then copyToRepository copies using the
    ''' repository id, target directory and history flag. No log is written.
    ''' </summary>
    Public Function CopyLocal( _
        ByVal Server As String, _
        ByVal Port As Short, _
        ByVal Dir As String, _
        Optional ByVal WithHis As Boolean = False _
    ) As Boolean
        Try
            '1. 检查磁盘空间
            Dim totalSize As Long = 0
            If Not GetFilesInfo(totalSize) Then
                Return False
            End If
            If WithHis Then
                Dim totalHisSize As Long = 0
                If Not GetHistorySpace(totalHisSize) Then
                    Return false
                End If
                totalSize += totalHisSize
            End If
            Dim sDiskInfo As String = ""
            If Not NfsWrapper.Instance().getSpace("LocalHost", 7778, "_TODO", "_TODO", sDiskInfo) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return false
            End If
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(sDiskInfo)
            Dim diskNode As Xml.XmlElement = xmlDoc.SelectSingleNode("//disk[@name = '" + Dir.Substring(0, 2) + "']")
            Dim freeSpace As Long = CLng(diskNode.GetAttribute("freeSpace"))
            If freeSpace / 1024 < totalSize Then
                m_err.SetError(kCesErrDmRepositoryLessSpace, m_err.GetErrMsg(ResourceExternal.LoadResString("R1060"), Dir), ToString)
                Return false
            End If

            If Not NfsWrapper.Instance.copyToRepository(m_iRepositoryId, Dir, WithHis) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20109, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Same space check against the given server. UploadRepository then receives the server, port
    ''' and credentials along with the directory and history flag, and no log is written.
    ''' </summary>
    Public Function UploadFromLocal( _
        ByVal Server As String, _
        ByVal Port As Short, _
        ByVal winUser As String, _
        ByVal winUserPwd As String, _
        ByVal Dir As String, _
        Optional ByVal WithHis As Boolean = False _
    ) As Boolean
        Try
            '1. 检查磁盘空间
            Dim totalSize As Long = 0
            If Not GetFilesInfo(totalSize) Then
                Return False
            End If
            If WithHis Then
                Dim totalHisSize As Long = 0
                If Not GetHistorySpace(totalHisSize) Then
                    Return false
                End If
                totalSize += totalHisSize
            End If

            Dim sDiskInfo As String = ""
            If Not NfsWrapper.Instance().getSpace(Server, Port, winUser, winUserPwd, sDiskInfo) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return false
            End If
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(sDiskInfo)
            Dim diskNode As Xml.XmlElement = xmlDoc.SelectSingleNode("//disk[@name = '" + Dir.Substring(0, 2) + "']")
            Dim freeSpace As Long = CLng(diskNode.GetAttribute("freeSpace"))
            If freeSpace / 1024 < totalSize Then
                m_err.SetError(kCesErrDmRepositoryLessSpace, m_err.GetErrMsg(ResourceExternal.LoadResString("R1060"), Dir), ToString)
                Return false
            End If

            If Not NfsWrapper.Instance.UploadRepository(m_iRepositoryId, Server, Port, winUser, winUserPwd, Dir, WithHis) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance)
                Return False
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20109, ex.Message)
        End Try

        Return False
    End Function

    Private Function Add(ByVal dba As IDBAccessor) As Boolean
        ' Validates path nesting before anything is created, then creates the directory tree on
        ' the file server before any row is inserted.
        If Not CheckPhypathIsValid() Then
            Return False
        End If

        '建文档库根路径
        If Not CreateNfsSubDir() Then
            Return False
        End If

        '2. 插入文档库表
        '先得到一个id
        If m_iRepositoryId = 0 Then
            ' An id preset by the caller is kept. Otherwise DBPub allocates one id from the
            ' repository sequence, using the same accessor.
            m_iRepositoryId = MyBase.DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdDmRepoId, 1)
            If Not m_err.CheckExecIsOk(MyBase.DBPub) Then
                Return False
            End If
        End If

        '建文档库根目录
        m_oFolder = New DmFolder(m_oConnState)
        ' The root folder node is named after the repository and is created with the passed
        ' accessor, like the insert that follows.
        If Not m_oFolder.NewRoot(m_sName, dba) Then
            m_err.CheckExecIsOk(m_oFolder)
            Return False
        End If
        ' FOLDER_ID must be known before InsertDB, which writes it into the row.
        m_iFolderId = m_oFolder.folderId

        '插文档库表
        If Not InsertDB(dba) Then
            Return False
        End If

        '把创建者作为文档库的管理者
        Dim authList As New DmAuthList(m_oConnState)
        ' The logged-in user becomes the first manager, saved through the passed accessor.
        If Not authList.SaveManager(m_iRepositoryId, m_oConnState.loginInfo.userId, dba) Then
            m_err.CheckExecIsOk(authList)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds the 15 column values with a counter that starts at -1, so the indexes run from 0 to
    ''' 14 in the order listed. The creator is always the logged-in user, overwriting any value set
    ''' earlier.
    ''' </summary>
    Private Function InsertDB(ByVal dba As IDBAccessor) As Boolean
        Dim oValueParam As cESParams
        Dim i As Integer = -1

        m_iCreatorId = m_oConnState.loginInfo.userId
        m_sCreatorName = m_oConnState.loginInfo.userName

        oValueParam = New cESParams
        i = i + 1
        oValueParam.SetInt(i, "REPOSITORY_ID", m_iRepositoryId)
        i = i + 1
        oValueParam.SetInt(i, "FOLDER_ID", m_iFolderId)
        i = i + 1
        oValueParam.SetText(i, "NAME", m_sName)
        i = i + 1
        oValueParam.SetText(i, "SERVER", m_sServer)
        i = i + 1
        oValueParam.SetInt(i, "PORT", m_iPort)
        i = i + 1
        oValueParam.SetText(i, "WinUser", m_sWinUser)
        i = i + 1
        oValueParam.SetText(i, "WinUserPWd", WinUserPwd)
        i = i + 1
        oValueParam.SetText(i, "PHYPATH", m_sPhypath)
        i = i + 1
        oValueParam.SetText(i, "REPOSITORY_DESC", m_sRepositoryDesc)
        i = i + 1
        oValueParam.SetInt(i, "CREATOR_ID", m_iCreatorId)
        i = i + 1
        oValueParam.SetText(i, "CREATOR_NAME", m_sCreatorName)
        i = i + 1
        ' CREATE_TIME receives the text that SqlFuncDateTime returns for this DBMS type, with an
        ' extra True argument, instead of m_dCreateTime.
        oValueParam.SetText(i, "CREATE_TIME", MyBase.DBPub.SqlFuncDateTime(dba.DBMSType), True)
        i = i + 1
        oValueParam.SetInt(i, "HistoryPart", m_bHistoryPart)
        i = i + 1
        oValueParam.SetInt(i, "HistoryRecords", m_iHistoryRecords)
        i = i + 1
        ' Stores the Boolean as 1 or 0, the same encoding SetPropFromRs reads back.
        oValueParam.SetInt(i, "ClearTempFile", Convert.ToInt32(IIf(m_bClearTempFile, 1, 0)))

        If Not dba.InsertTable("ES_DMREPOSITORY", oValueParam) Then
            m_err.CheckExecIsOk(dba)
            Return  False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Updates only the editable columns. FOLDER_ID, PHYPATH and the creator fields keep their
    ''' stored values; PHYPATH changes go through saveTransfer.
    ''' </summary>
    Private Function Update(ByVal dba As IDBAccessor) As Boolean
        Dim i As Integer = -1

        Dim oParam As New cESParams
        i = i + 1
        oParam.SetText(i, "NAME", m_sName)
        i = i + 1
        oParam.SetText(i, "SERVER", m_sServer)
        i = i + 1
        oParam.SetInt(i, "PORT", m_iPort)
        i = i + 1
        oParam.SetText(i, "REPOSITORY_DESC", m_sRepositoryDesc)
        i = i + 1
        oParam.SetText(i, "WinUser", m_sWinUser)
        i = i + 1
        oParam.SetText(i, "WinUserPWd", m_sWinUserPwd)
        i = i + 1
        oParam.SetInt(i, "HistoryPart", m_bHistoryPart)
        i = i + 1
        oParam.SetInt(i, "HistoryRecords", m_iHistoryRecords)
        i = i + 1
        oParam.SetInt(i, "ClearTempFile", Convert.ToInt32(IIf(m_bClearTempFile, 1, 0)))

        Dim oParamWhere As New cESParams
        oParamWhere.SetInt(0, "REPOSITORY_ID", m_iRepositoryId)

        ' The Boolean result is not read; success is decided by CheckExecIsOk on the accessor.
        dba.UpdateTable("ES_DMREPOSITORY", oParam, oParamWhere)
        '更新失败
        If Not m_err.CheckExecIsOk(dba) Then
            Return False
        End If

        '如果name属性change了，要求修改folders表
        If m_sName <> m_sOldName Then
            ' The folder cached by Add or Delete is reused. Otherwise the root folder is loaded by
            ' FOLDER_ID.
            If m_oFolder Is Nothing Then
                m_oFolder = New DmFolder(m_oConnState)
                If Not m_oFolder.GetOne(m_iFolderId, CESENUM_DMFOLDER_FILTER.kFilterFolderId) Then
                    m_err.CheckExecIsOk(m_oFolder)
                    Return False
                End If
            End If

            ' The root folder takes the new name through the same accessor, keeping the folder and
            ' repository names in step.
            m_oFolder.folderName = m_sName
            If Not m_oFolder.Update(dba) Then
                m_err.CheckExecIsOk(m_oFolder)
                Return False
            End If
        End If

        Return True
    End Function

    '更新文档库移到NFS
    Public Function saveTransfer() As Boolean
        ' Unlike Update, this also writes PHYPATH, saves a transfer log and commits on its own. It
        ' has no Try block and does not reset m_err, so exceptions reach the caller.
        Dim i As Integer = -1

        Dim oParam As New cESParams
        i += 1
        oParam.SetText(i, "NAME", m_sName)
        i += 1
        oParam.SetText(i, "SERVER", m_sServer)
        i += 1
        oParam.SetInt(i, "PORT", m_iPort)
        i += 1
        oParam.SetText(i, "PHYPATH", m_sPhypath)
        i += 1
        oParam.SetText(i, "REPOSITORY_DESC", m_sRepositoryDesc)
        i += 1
        oParam.SetText(i, "WinUser", m_sWinUser)
        i += 1
        oParam.SetText(i, "WinUserPWd", m_sWinUserPwd)
        i += 1
        oParam.SetInt(i, "HistoryPart", m_bHistoryPart)
        i += 1
        oParam.SetInt(i, "HistoryRecords", m_iHistoryRecords)
        i += 1
        oParam.SetInt(i, "ClearTempFile", Convert.ToInt32(IIf(m_bClearTempFile, 1, 0)))

        Dim oParamWhere As New cESParams
        oParamWhere.SetInt(0, "REPOSITORY_ID", m_iRepositoryId)

        m_oDba.UpdateTable("ES_DMREPOSITORY", oParam, oParamWhere)
        If Not m_err.CheckExecIsOk(m_oDba) Then
            Return False
        End If

        ' The transfer log records the name, server and path as they are after the change, and it
        ' is saved before the commit.
        NewLogTransfer().Save()

        If Not m_oDba.CommitTrans Then
            m_err.CheckExecIsOk(m_oDba)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses getSpace only as a reachability and credential probe, and the returned disk XML is
    ''' discarded.
    ''' </summary>
    Private Function checkRemoteValid() As Boolean
        Dim sDiskInfo As String = ""
        ' CShort converts the port, so a port above 32767 throws OverflowException, which the
        ' Catch in Save records.
        If Not NfsWrapper.Instance().getSpace(m_sServer, CShort(m_iPort), m_sWinUser, _
                                              m_sWinUserPwd, sDiskInfo) Then
            m_err.CheckExecIsOk(NfsWrapper.Instance)
            Return false
        End If

        Return True
    End Function

    ''' <summary>
    ''' Creates the repository root first, then the trunk, history and baseline subdirectories under
    ''' it. It stops at the first failure and copies the wrapper's error into m_err.
    ''' </summary>
    Private Function CreateNfsSubDir() As Boolean
        If Not NfsWrapper.Instance.Mk( _
                m_sServer, m_iPort, m_sWinUser, m_sWinUserPwd, _
                m_sPhypath, "") Then
            m_err.CheckExecIsOk(NfsWrapper.Instance)
            Return  False
        End If
        If Not NfsWrapper.Instance.Mk( _
                m_sServer, m_iPort, m_sWinUser, m_sWinUserPwd, _
                m_sPhypath, "trunk") Then
            m_err.CheckExecIsOk(NfsWrapper.Instance)
            Return  False
        End If
        If Not NfsWrapper.Instance.Mk( _
                m_sServer, m_iPort, m_sWinUser, m_sWinUserPwd, _
                m_sPhypath, "history") Then
            m_err.CheckExecIsOk(NfsWrapper.Instance)
            Return  False
        End If
        If Not NfsWrapper.Instance.Mk( _
                m_sServer, m_iPort, m_sWinUser, m_sWinUserPwd, _
                m_sPhypath, "baseline") Then
            m_err.CheckExecIsOk(NfsWrapper.Instance)
            Return  False
        End If
        Return True
    End Function

    Private Sub NewLogSave()
        Dim ob As New DmLog(m_oConnState)
        Dim sInfo As String

        ' The folder path argument is the folder id between dots, so folder 12 gives .12.; every
        ' log helper here uses the same format.
        If Not m_bExistsDb Then
            ob.SaveNewLog(ResourceExternal.LoadResString("R1045"), "", m_iRepositoryId, _
                    CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpAdd, m_err.GetErrMsg(ResourceExternal.LoadResString("R1046"), m_sName), m_iRepositoryId, "." & CStr(m_iFolderId) & ".", "", 0)
        Else
            sInfo = ResourceExternal.LoadResString("R1047")
            ' Resource text R1048 is appended only on a rename. GetErrMsg then fills the combined
            ' text with the old and new names.
            If m_sName <> m_sOldName Then
                sInfo = sInfo & ResourceExternal.LoadResString("R1048")
            End If
            sInfo = m_err.GetErrMsg(sInfo, m_sOldName, m_sName)

            ob.SaveNewLog(ResourceExternal.LoadResString("R1049"), "", m_iRepositoryId, _
                    CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpUpdate, sInfo, m_iRepositoryId, "." & CStr(m_iFolderId) & ".", "", 0)
        End If
    End Sub

    ''' <summary>
    ''' Returns the entry without saving it, so Delete can pass it to the folder delete before
    ''' saving it.
    ''' </summary>
    Private Function NewLogDelete() As DmLog
        Dim ob As New DmLog(m_oConnState)

        ob.NewLog(ResourceExternal.LoadResString("R1050"), "", m_iRepositoryId, _
                        CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete, m_err.GetErrMsg(ResourceExternal.LoadResString("R1051"), m_sName), m_iRepositoryId, "." & CStr(m_iFolderId) & ".", "", 0)

        Return  ob
    End Function

    ''' <summary>
    ''' Describes the backup by filling the repository name and target directory into resource text
    ''' R1062; BackUp saves the returned entry.
    ''' </summary>
    Private Function NewLogBackUp(ByVal TargetDir As String) As DmLog
        Dim ob As New DmLog(m_oConnState)

        ob.NewLog(ResourceExternal.LoadResString("R1061"), "", m_iRepositoryId, _
                        CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpbackup, m_err.GetErrMsg(ResourceExternal.LoadResString("R1062"), m_sName, TargetDir), m_iRepositoryId, "." & CStr(m_iFolderId) & ".", "", 0)

        Return ob
    End Function

    Private Function NewLogTransfer() As DmLog
        Dim ob As New DmLog(m_oConnState)

        ' Each resource lookup here carries inline fallback text, unlike the other log helpers.
        ' The message is filled with the name, server and path, in that order.
        ob.NewLog(ResourceExternal.LoadResString("R0", "文档库-转移"), "", m_iRepositoryId, _
                CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpTransfer, _
                m_err.GetErrMsg(ResourceExternal.LoadResString("R1064", "把文档库 @ 转移到机器 @ 的目录 @ 下"), m_sName, m_sServer, m_sPhypath), _
                m_iRepositoryId, "." & CStr(m_iFolderId) & ".", "", 0)

        Return ob
    End Function

End Class
