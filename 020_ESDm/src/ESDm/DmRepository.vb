' Represents one document-repository record in ES_DMREPOSITORY and keeps its database row, its
' root DmFolder, its access list and its physical storage area in step. Save either creates
' everything for a new repository or updates an existing row, then commits and writes a DmLog
' entry. Delete removes the row and the root folder, moves the storage to a renamed history
' location and repoints history rows. The backup and copy methods first total the document sizes
' from the database, compare them with the free space reported by the storage service, and then
' hand the transfer to NfsWrapper. Most methods report failure by returning False with details
' left in m_err, so callers should read the error after a False result.
Option Strict Off
Option Explicit On

Imports ESCor
Imports ESCom

Imports CLDBCommon
Imports System.Xml
Imports System.Runtime.InteropServices

Namespace ESDm
Public Class DmRepository
    Inherits Bo
    Implements IBoHasKey

    ''' <summary>
    ''' Zero means the record has not been saved yet; Init derives m_bExistsDb from this value, and
    ''' SaveNewOnDba assigns an id only when it is still zero.
    ''' </summary>
    Private crepositoryId As Integer
    ''' <summary>
    ''' Id of the root DmFolder created for this repository; it is used as the log path ".id." and
    ''' to reload the folder for renames and deletion.
    ''' </summary>
    Private cfolderId As Integer
    Private cname As String
    Private cserver As String
    Private cport As Integer
    Private cWinUser As String = ""
    ''' <summary>
    ''' Kept exactly as stored in the database; WinUserPwdDecrypted is the only member that decrypts
    ''' it.
    ''' </summary>
    Private cWinUserPwd As String = ""
    Private cphyPath As String
    Private cdesc As String = ""
    Private ccreatorId As Integer
    Private ccreatorName As String
    Private ccreateTime As Date
    Private chistoryPart As Integer
    Private chistoryRecords As Integer
    Private cclearTempFile As Boolean
    Private csetFileReadonly As Boolean

    ''' <summary>
    ''' Root folder cached by SaveNewOnDba, Delete or SaveExistOnDba, so a rename after a save can
    ''' reuse it instead of loading it again.
    ''' </summary>
    Private csavedFolder As DmFolder

    ''' <summary>
    ''' Name as of the last load or successful Save; comparing it with cname tells SaveExistOnDba,
    ''' saveTransfer and SaveLog whether the repository was renamed.
    ''' </summary>
    Private csavedName As String

    ''' <summary>
    ''' Filled only by GetFilesInfo; Init resets it to zero and the size text to "0 Bytes".
    ''' </summary>
    Private mintFileNum As Integer = 0
    Private mstrTotalFileSize As String = ""

    ''' <summary>
    ''' This constructor does not call Init, so fields keep their declared initial values and
    ''' fileSize returns "" until GetFilesInfo runs.
    ''' </summary>
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub
    Public Sub New(Optional ByVal repository_id As Integer = 0, _
                   Optional ByVal folder_id As Integer = 0, _
                   Optional ByVal name As String = "", _
                   Optional ByVal server As String = "", _
                   Optional ByVal port As Integer = 0, _
                   Optional ByVal winUser As String = "", _
                   Optional ByVal winUserPwd As String = "", _
                   Optional ByVal phypath As String = "", _
                   Optional ByVal repository_desc As String = "", _
                   Optional ByVal creator_id As Integer = 0, _
                   Optional ByVal creator_name As String = "", _
                   Optional ByVal create_time As Date = #1/1/1900#, _
                   Optional ByVal history_part As Integer = 0, _
                   Optional ByVal history_records As Integer = 0, _
                   Optional ByVal clear_tempfile As Boolean = False, _
                   Optional ByVal setfile_readonly As Boolean = True)
        ' All field setup goes through Init, so building an object and reloading it with
        ' SetPropFromRs follow the same rules.
        Init(repository_id, folder_id, name, server, port, winUser, winUserPwd, phypath, repository_desc, _
             creator_id, creator_name, create_time, history_part, history_records, clear_tempfile, setfile_readonly)
    End Sub
    ''' <summary>
    ''' Overwrites every field and resets derived state: the object counts as existing exactly when
    ''' repository_id is non-zero, the saved name becomes the given name, and the file statistics
    ''' are cleared.
    ''' </summary>
    Public Sub Init(Optional ByVal repository_id As Integer = 0, _
                    Optional ByVal folder_id As Integer = 0, _
                    Optional ByVal name As String = "", _
                    Optional ByVal server As String = "", _
                    Optional ByVal port As Integer = 0, _
                    Optional ByVal winUser As String = "", _
                    Optional ByVal winUserPwd As String = "", _
                    Optional ByVal phypath As String = "", _
                    Optional ByVal repository_desc As String = "", _
                    Optional ByVal creator_id As Integer = 0, _
                    Optional ByVal creator_name As String = "", _
                    Optional ByVal create_time As Date = #1/1/1900#, _
                    Optional ByVal history_part As Integer = 0, _
                    Optional ByVal history_records As Integer = 0, _
                    Optional ByVal clear_tempfile As Boolean = False, _
                    Optional ByVal setfile_readonly As Boolean = True)
        crepositoryId = repository_id
        cfolderId = folder_id
        cname = name
        cserver = server
        cport = port

        cWinUser = winUser
        cWinUserPwd = winUserPwd

        cphyPath = phypath
        cdesc = repository_desc
        ccreatorId = creator_id
        ccreatorName = creator_name
        ccreateTime = create_time
        chistoryPart = history_part
        chistoryRecords = history_records

        ' Save uses this flag to choose between insert and update, so passing a non-zero id here
        ' makes the next Save update that row instead of creating one.
        m_bExistsDb = (crepositoryId <> 0)

        ' Snapshots the name so a later change can be detected as a rename.
        csavedName = cname
        mintFileNum = 0
        mstrTotalFileSize = "0 Bytes"
        cclearTempFile = clear_tempfile

        csetFileReadonly = setfile_readonly
    End Sub

    ''' <summary>
    ''' Returns the repository id boxed as Object for IBoHasKey.
    ''' </summary>
    Public ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            Key = crepositoryId
        End Get
    End Property
    Public Property repositoryId() As Integer
        Get
            repositoryId = crepositoryId
        End Get
        Set(ByVal Value As Integer)
            crepositoryId = Value
        End Set
    End Property
    Public Property folderId() As Integer
        Get
            folderId = cfolderId
        End Get
        Set(ByVal Value As Integer)
            cfolderId = Value
        End Set
    End Property
    Public Property name() As String
        Get
            name = cname
        End Get
        Set(ByVal Value As String)
            cname = Value
        End Set
    End Property
    Public Property server() As String
        Get
            server = cserver
        End Get
        Set(ByVal Value As String)
            cserver = Value
        End Set
    End Property
    Public Property port() As Integer
        Get
            port = cport
        End Get
        Set(ByVal Value As Integer)
            cport = Value
        End Set
    End Property
    ''' <summary>
    ''' Read from the shared NfsWrapper instance rather than from this record, so every repository
    ''' reports the same value.
    ''' </summary>
    Public ReadOnly Property dataPort() As Integer
        Get
            dataPort = NfsWrapper.Instance().dataPort
        End Get
    End Property

    Public Property WinUser() As String
        Get
            WinUser = cWinUser
        End Get
        Set(ByVal Value As String)
            ' Nothing is turned into "" so parameter building and comparisons never see a null
            ' user name.
            If Value Is Nothing Then Value = ""
            cWinUser = Value
        End Set
    End Property
    Public Property WinUserPwd() As String
        Get
            WinUserPwd = cWinUserPwd
        End Get
        Set(ByVal Value As String)
            ' Same normalisation as WinUser; the value is stored as given, with no encryption.
            If Value Is Nothing Then Value = ""
            cWinUserPwd = Value
        End Set
    End Property
    Public ReadOnly Property WinUserPwdDecrypted() As String
        Get
            ' Decrypts with the same class key that EncrpytWinUserPwd uses, so only values
            ' produced by that method come back readable.
            WinUserPwdDecrypted = DBHelper.DecryptSM4(cWinUserPwd, cERPTDispwd)
        End Get
    End Property
    Public Property phyPath() As String
        Get
            phyPath = cphyPath
        End Get
        Set(ByVal Value As String)
            cphyPath = Value
        End Set
    End Property
    Public Property desc() As String
        Get
            desc = cdesc
        End Get
        Set(ByVal Value As String)
            cdesc = Value
        End Set
    End Property
    Public Property creatorId() As Integer
        Get
            creatorId = ccreatorId
        End Get
        Set(ByVal Value As Integer)
            ccreatorId = Value
        End Set
    End Property
    Public Property creatorName() As String
        Get
            creatorName = ccreatorName
        End Get
        Set(ByVal Value As String)
            ccreatorName = Value
        End Set
    End Property
    Public Property createTime() As Date
        Get
            createTime = ccreateTime
        End Get
        Set(ByVal Value As Date)
            ccreateTime = Value
        End Set
    End Property

    Public ReadOnly Property fileNum() As Integer
        Get
            fileNum = mintFileNum
        End Get
    End Property
    Public ReadOnly Property fileSize() As String
        Get
            fileSize = mstrTotalFileSize
        End Get
    End Property
    Public Property historyPart() As Integer
        Get
            historyPart = chistoryPart
        End Get
        Set(ByVal Value As Integer)
            chistoryPart = Value
        End Set
    End Property
    Public Property historyRecords() As Integer
        Get
            historyRecords = chistoryRecords
        End Get
        Set(ByVal Value As Integer)
            chistoryRecords = Value
        End Set
    End Property

    Public Property clearTempFile() As Boolean
        Get
            clearTempFile = cclearTempFile
        End Get
        Set(ByVal Value As Boolean)
            cclearTempFile = Value
        End Set
    End Property

    Public Property SetFileReadonly() As Boolean
        Get
            SetFileReadonly = csetFileReadonly
        End Get
        Set(ByVal Value As Boolean)
            csetFileReadonly = Value
        End Set
    End Property

    ''' <summary>
    ''' Connects the base data access first and then the storage service; both must be usable before
    ''' Save, Delete or the transfer methods run.
    ''' </summary>
    Public Overrides Function Connect(ByVal connState As CESTypeConnState, _
                                Optional ByVal otherDb As String = "") As Boolean
        Connect = False
        If Not MyBase.Connect(connState, otherDb) Then Exit Function

        '连接存储管理器组件
        If Not NfsWrapper.Instance().Connect(connState) Then
            ' If the storage Connect returns False but CheckExecIsOk finds no recorded error on
            ' the wrapper, execution falls through and Connect still returns True.
            If Not m_err.CheckExecIsOk(NfsWrapper.Instance()) Then Exit Function
        End If

        Connect = True
    End Function

    ''' <summary>
    ''' Shared key for EncrpytWinUserPwd and WinUserPwdDecrypted; both sides must use the same value
    ''' for stored passwords to round-trip.
    ''' </summary>
    Private Const cERPTDispwd = "SM4_KEY_PLACEHOLDER"
    ''' <summary>
    ''' Callers use this to prepare a password before putting it in WinUserPwd or UpdatePwd, because
    ''' neither of those encrypts.
    ''' </summary>
    Public Shared Function EncrpytWinUserPwd(ByVal v As String) As String
        Return DBHelper.EncryptSM4(v, cERPTDispwd)
    End Function

    ''' <summary>
    ''' Runs the insert or update steps on m_oDba, commits once, writes the log and only then marks
    ''' the object as saved. Any step that fails leaves the method returning False with the reason
    ''' in m_err.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()

            ' A new repository gets its path-conflict check, storage folders, id, root folder, row
            ' and access list in SaveNewOnDba.
            If Not m_bExistsDb Then
                If Not SaveNewOnDba(m_oDba) Then Exit Function
            Else
                ' An existing repository only needs to confirm that its storage server still
                ' answers before its row is updated.
                If Not CheckPhypathExist() Then Exit Function
                If Not SaveExistOnDba(m_oDba) Then Exit Function
            End If

            If Not m_oDba.CommitTrans Then
                m_err.CheckExecIsOk(m_oDba)
                Exit Function
            End If

            '记录日志
            SaveLog()
            m_bExistsDb = True
            csavedName = cname

            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(kCesErrDmRepositoryFnSave, e.Message)
        Finally
        End Try
    End Function

    Public Function HasRepository() As Boolean
        Try
            m_err.Reset()

            Dim rs As IESRecordset
            '判断文档库是否存在
            rs = m_oDba.SelectTable("ES_DMREPOSITORY", "*")
            If Not m_err.CheckExecIsOk(m_oDba) Then Exit Function

            HasRepository = Not rs.eof

        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(-1, e.Message)
        Finally
        End Try
    End Function

    Public Function GetOne(ByVal repoId As Integer) As Boolean
        Try
            m_err.Reset()

            Dim rs As IESRecordset
            Dim params As New cESParams
            ' Filters on the single key column; the "0" is the parameter position.
            params.SetInt(0, "REPOSITORY_ID", repoId)
            rs = m_oDba.SelectTable("ES_DMREPOSITORY", "*", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Exit Function

            ' A missing id is reported as an error, not as an empty success, so callers can rely
            ' on a True result meaning the fields were loaded.
            If rs.eof Then
                m_err.SetError(kCesErrDmRepositoryGetOneNotExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1043"), repoId))
                Exit Function
            End If

            SetPropFromRs(rs)
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(kCesErrDmRepositoryFnGetOne, e.Message)
        Finally
        End Try
    End Function

    Public Function SaveManager(ByVal userIds As String) As Boolean
        Try
            m_err.Reset()

            ' Managers are stored as special authorisations in DmAuthList; passing Nothing as the
            ' accessor leaves the choice of connection to DmAuthList.
            Dim dmauthlist As New DmAuthList(m_oConnState)
            If Not dmauthlist.SaveSpecialAuthUsers(crepositoryId, userIds, Nothing) Then
                m_err.CheckExecIsOk(dmauthlist)
                Exit Function
            End If
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(kCesErrDmRepositoryFnSaveManager, e.Message)
        Finally
        End Try
    End Function

    Public Function GetManager(ByRef userIds As String, ByRef userNames As String) As Boolean
        Try
            m_err.Reset()

            Dim dmauthlist As New DmAuthList(m_oConnState)
            ' Fills both ByRef strings from DmAuthList; they are only meaningful when True is
            ' returned.
            If Not dmauthlist.GetSpecialAuthUsers(crepositoryId, userIds, userNames) Then
                m_err.CheckExecIsOk(dmauthlist)
                Exit Function
            End If
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(kCesErrDmRepositoryFnGetManager, e.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Removes the row and root folder, then moves the stored files aside and repoints history
    ''' rows. Once the folder delete succeeds the method returns True, even when the rename, history
    ''' update or commit that follow fail; those later failures are only recorded in m_err.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim deleted As Boolean = False

        Try
            m_err.Reset()


            '删除目录
            csavedFolder = New DmFolder(m_oConnState)
            ' The root folder is loaded before anything is deleted, so a bad cfolderId stops the
            ' method with the database untouched.
            If Not csavedFolder.GetOne(cfolderId, CESENUM_DMFOLDER_FILTER.kFilterFolderId) Then
                m_err.CheckExecIsOk(csavedFolder)
                Return False
            End If

            '删除文档库记录
            Dim params As New cESParams
            params.SetInt(0, "REPOSITORY_ID", crepositoryId)
            m_oDba.DeleteTable("ES_DMREPOSITORY", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False

            ' The log is built first but saved only after the folder delete, because
            ' DmFolder.Delete receives it and works on the same accessor.
            Dim log As DmLog = SaveLogForDelete()
            If Not csavedFolder.Delete(m_oDba, log) Then
                m_err.CheckExecIsOk(csavedFolder)
                Return False
            End If
            deleted = True
            log.Save()

            '把文档库的文件从数据存储目录重命名到历史文件夹下
            Dim r As New Random
            ' Builds a unique sibling path, e.g. phyPath "D:\repo1" with ticks 638000000000000000
            ' and random 42 gives "D:\repo1_history_638000000000000000_42"; Random.Next(99) yields
            ' 0 to 98.
            Dim newRepository As String = cphyPath & "_history_" & Now.Ticks.ToString & "_" & r.Next(99).ToString
            ' The service locates the storage by repository id, so the rename works even though
            ' the row was just deleted in the open transaction.
            If Not NfsWrapper.Instance().RenameFolder(repositoryId, "", newRepository) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance())
                Return deleted
            End If

            '更新历史状态表中的存储PHY路径
            cphyPath = newRepository
            Dim params2 As cESParams
            params2 = New cESParams
            params2.SetText(0, "REPOSITORY_PHYPATH", newRepository)
            ' Reuses params (REPOSITORY_ID = this id) as the WHERE clause, so every history row of
            ' this repository now points at the renamed storage.
            If Not m_oDba.UpdateTable("ES_DMDOC_HISTORY", params2, params) Then
                m_err.CheckExecIsOk(m_oDba)
                Return deleted
            End If

            If Not m_oDba.CommitTrans Then
                m_err.CheckExecIsOk(m_oDba)
                Return deleted
            End If

            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(kCesErrDmRepositoryFnDelete, e.Message)
        Finally
        End Try
        Return deleted
    End Function

    ''' <summary>
    ''' Loads all fields from one ES_DMREPOSITORY row through Init, so the object becomes "existing"
    ''' whenever the row has a non-zero id.
    ''' </summary>
    Public Sub SetPropFromRs(ByVal rs As IESRecordset)
        Init(rs.fieldsInt("REPOSITORY_ID"), _
            rs.fieldsInt("FOLDER_ID"), _
            rs.fieldsText("NAME"), _
            rs.fieldsText("SERVER"), _
            rs.fieldsInt("PORT"), _
            rs.fieldsText("WinUser"), _
            rs.fieldsText("WinUserPWd"), _
            rs.fieldsText("PHYPATH"), _
            rs.fieldsText("REPOSITORY_DESC"), _
            rs.fieldsInt("CREATOR_ID"), _
            rs.fieldsText("CREATOR_NAME"), _
            rs.fieldsDate("CREATE_TIME"), _
            rs.fieldsInt("HistoryPart"), _
            rs.fieldsInt("HistoryRecords"), _
            rs.fieldsInt("ClearTempFile") = 1, _
            rs.fieldsInt("SetFileReadOnly") = 1)
    End Sub

    Public Function CheckNameIsUnique() As Boolean
        ' The key column name is passed only when the record already exists; for a new repository
        ' an empty string goes in its place.
        Return CheckAKIsUnique(cname, "ES_DMREPOSITORY", "NAME", CStr(IIf(m_bExistsDb, "REPOSITORY_ID", "")), crepositoryId)
    End Function

    ''' <summary>
    ''' Rejects a path that overlaps another repository on the same server: equal to it, inside it,
    ''' or containing it. Returns True only when no such row exists; otherwise the error names the
    ''' conflicting path.
    ''' </summary>
    Public Function CheckPhypathIsValid() As Boolean
        Try
            Dim rs As IESRecordset
            Dim params As New cESParams
            params.SetText(0, "SERVER", cserver)
            ' Pattern for existing paths inside or equal to ours: with cphyPath "D:\docs", an
            ' existing "D:\docs\a" becomes "D:\docs\a\" and matches "D:\docs\%".
            params.SetText(1, "PHYPATH", cphyPath & "\%")
            ' Value tested against existing paths that contain ours: with cphyPath "D:\docs\a",
            ' "D:\docs\a\" matches an existing "D:\docs" as "D:\docs\%".
            params.SetText(2, "PHYPATH", cphyPath & "\")
            ' Excludes this repository's own row; for a new repository the id is still 0 here,
            ' because SaveNewOnDba calls this check before assigning an id.
            params.SetInt(3, "REPOSITORY_ID", crepositoryId)
            Dim strSql As String
            ' Parameters bind by position in the order SERVER, pattern, value, id. The appended
            ' backslash stops "D:\doc" from matching "D:\docs", and ESCAPE sets the single quote
            ' as LIKE's escape character.
            strSql = "select 1 from ES_DMREPOSITORY where (SERVER=? and (PHYPATH" & SqlHelper.ConcatStr(m_oDba.DBMSType) & "'\' like ? ESCAPE '''' or ? like PHYPATH" & SqlHelper.ConcatStr(m_oDba.DBMSType) & "'\%' ESCAPE ''''))"
            strSql = strSql & " and REPOSITORY_ID<>?"
            rs = m_oDba.ExecQuery(strSql, params)
            If rs.rowCount = 0 Then
                CheckPhypathIsValid = True
                Exit Function
            Else
                m_err.SetError(kCesErrDmRepositoryPhypathExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1044"), cphyPath), Me.ToString)
                Exit Function
            End If
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(kCesErrDmRepositoryFnCheckPhypathIsValid, e.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Counts the documents of this repository and totals their sizes, updating fileNum and
    ''' fileSize and returning the raw total through totalSize. Sizes are stored split into three
    ''' columns and are recombined here.
    ''' </summary>
    Public Function GetFilesInfo(Optional ByRef totalSize As Long = 0) As Boolean
        Try
            Dim params As New cESParams
            params.SetInt(0, "REPOSITORY_ID", crepositoryId)

            Dim rs As IESRecordset
            Dim strSql As String
            strSql = "select count(*), "
            strSql = strSql & "sum(SIZE_G) as SIZE_G ,"
            strSql = strSql & "sum(SIZE_M) as SIZE_M ,"
            strSql = strSql & "sum(SIZE_B) as SIZE_B "
            strSql = strSql & " from ES_DMDOC"
            strSql = strSql & " where REPOSITORY_ID=?"

            rs = m_oDba.ExecQuery(strSql, params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False

            ' With no result row the fields and totalSize keep their previous values and the call
            ' still succeeds.
            If rs.eof Then
                Return True
            End If

            mintFileNum = rs.fieldsInt(0)
            ' Column 0 is the count; columns 1 to 3 are the G, M and B sums passed to PubFunc for
            ' display text.
            mstrTotalFileSize = PubFunc.GetFileSizeSpec(rs.fieldsInt(1), rs.fieldsInt(2), rs.fieldsInt(3))
            ' Recombines with factors 1024*1024, 1024 and 1, e.g. G=1, M=2, B=3 gives
            ' 1048576+2048+3 = 1050627. CLng comes before the multiplication so large G sums do
            ' not overflow Integer.
            totalSize = CLng(rs.fieldsInt(1)) * 1024 * 1024 + CLng(rs.fieldsInt(2)) * 1024 + rs.fieldsInt(3)

            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(kCesErrDmRepositoryFnGetFilesInfo, e.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same recombination as GetFilesInfo but over ES_DMDOC_HISTORY, and with no count column, so
    ''' the sums are at indexes 0 to 2. totalSize is left unchanged when no row comes back.
    ''' </summary>
    Public Function GetHistorySpace(ByRef totalSize As Long) As Boolean
        Try
            Dim params As New cESParams
            params.SetInt(0, "REPOSITORY_ID", crepositoryId)

            Dim rs As IESRecordset
            Dim strSql As String
            strSql = "select "
            strSql = strSql & "sum(SIZE_G) as SIZE_G ,"
            strSql = strSql & "sum(SIZE_M) as SIZE_M ,"
            strSql = strSql & "sum(SIZE_B) as SIZE_B "
            strSql = strSql & " from ES_DMDOC_HISTORY"
            strSql = strSql & " where REPOSITORY_ID=?"

            rs = m_oDba.ExecQuery(strSql, params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Exit Function

            If rs.eof Then
                Return True
            End If

            totalSize = CLng(rs.fieldsInt(0)) * 1024 * 1024 + CLng(rs.fieldsInt(1)) * 1024 + rs.fieldsInt(2)
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(20109, e.Message)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Estimates the needed space as the document total (plus history when WithHis), checks it
    ''' against the target drive's free space, asks the storage service to back up, and then saves a
    ''' backup log entry.
    ''' </summary>
    Public Function BackUp(ByVal Server As String, ByVal Port As Short, ByVal winUser As String, ByVal winUserPwd As String, ByVal Dir As String, Optional ByVal WithHis As Boolean = False) As Boolean
        Try
            '数据空间
            Dim dataSpace As Long
            dataSpace = 0
            If Not GetFilesInfo(dataSpace) Then
                Return False
            End If
            '历史空间
            If WithHis Then
                Dim hisSpace As Long
                hisSpace = 0
                If Not GetHistorySpace(hisSpace) Then
                    Return False
                End If
                dataSpace = dataSpace + hisSpace
            End If

            '检测目标服务器目的地址的剩余磁盘空间
            Dim strGetSpace As String = ""
            If Not NfsWrapper.Instance().getSpace(Server, Port, winUser, winUserPwd, strGetSpace) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance())
                Return False
            End If

            Dim xmlSpace As New Xml.XmlDocument
            ' Parsing with no resolver keeps the service reply from pulling in external DTDs or
            ' entities.
            xmlSpace.XmlResolver = Nothing
            xmlSpace.LoadXml(strGetSpace)

            Dim curDisk As Xml.XmlElement
            Dim space As Long
            ' The first two characters of Dir select the drive, e.g. "E:\bak" looks up disk name
            ' "E:". A Dir shorter than two characters, or no matching disk element, throws and
            ' ends in the generic error 20109.
            curDisk = xmlSpace.SelectSingleNode("//disk[@name = '" & Dir.Substring(0, 2) & "']")

            space = CLng(curDisk.GetAttribute("freeSpace"))
            ' freeSpace is divided by 1024 before the comparison, e.g. freeSpace 2048000 gives
            ' 2000, which fails against a need of 3000.
            If space / 1024 < dataSpace Then
                m_err.SetError(kCesErrDmRepositoryLessSpace, m_err.GetErrMsg(ResourceExternal.LoadResString("R1060"), Dir), Me.ToString)
                Return False
            End If

            If Not NfsWrapper.Instance().backRepository(crepositoryId, Dir, WithHis) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance())
                Return False
            End If

            '记录文档库备份日志
            Dim log As DmLog = SaveLogForBackUp(Dir)
            ' The log is only written after the backup call succeeds, so failed backups leave no
            ' entry.
            log.Save()
            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(20109, e.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Same space check as BackUp against the given server, then asks the service to copy the
    ''' repository there; unlike BackUp it writes no log.
    ''' </summary>
    Public Function CopyOnRemote(ByVal Server As String, ByVal Port As Short, ByVal winUser As String, ByVal winUserPwd As String, ByVal Dir As String, Optional ByVal WithHis As Boolean = False) As Boolean
        Try
            '数据空间
            Dim dataSpace As Long
            dataSpace = 0
            If Not GetFilesInfo(dataSpace) Then
                Return False
            End If
            '历史空间
            If WithHis Then
                Dim hisSpace As Long
                hisSpace = 0
                If Not GetHistorySpace(hisSpace) Then
                    Return False
                End If
                dataSpace = dataSpace + hisSpace
            End If

            '检测目标服务器目的地址的剩余磁盘空间
            Dim strGetSpace As String = ""
            If Not NfsWrapper.Instance().getSpace(Server, Port, winUser, winUserPwd, strGetSpace) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance())
                Return False
            End If

            Dim xmlSpace As New Xml.XmlDocument
            xmlSpace.XmlResolver = Nothing
            xmlSpace.LoadXml(strGetSpace)

            Dim curDisk As Xml.XmlElement
            Dim space As Long
            curDisk = xmlSpace.SelectSingleNode("//disk[@name = '" & Dir.Substring(0, 2) & "']")

            space = CLng(curDisk.GetAttribute("freeSpace"))
            If space / 1024 < dataSpace Then
                m_err.SetError(kCesErrDmRepositoryLessSpace, m_err.GetErrMsg(ResourceExternal.LoadResString("R1060"), Dir), Me.ToString)
                Return False
            End If

            If Not NfsWrapper.Instance().copyOnRepository(crepositoryId, Dir, WithHis) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance())
                Return False
            End If

            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(20109, e.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The space check here always queries a fixed host and port with fixed credentials rather than
    ''' the arguments, and then copies the repository to Dir through copyToRepository.
    ''' </summary>
    Public Function CopyLocal(ByVal Server As String, ByVal Port As Short, ByVal Dir As String, Optional ByVal WithHis As Boolean = False) As Boolean
        Try
            '数据空间
            Dim dataSpace As Long
            dataSpace = 0
            If Not GetFilesInfo(dataSpace) Then
                Return False
            End If
            '历史空间
            If WithHis Then
                Dim hisSpace As Long
                hisSpace = 0
                If Not GetHistorySpace(hisSpace) Then
                    Return False
                End If
                dataSpace = dataSpace + hisSpace
            End If

            '检测目标服务器目的地址的剩余磁盘空间
            Dim strGetSpace As String = ""
            If Not NfsWrapper.Instance().getSpace("LocalHost", 7778, "_TODO", "_TODO", strGetSpace) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance())
                Return False
            End If

            Dim xmlSpace As New Xml.XmlDocument
            xmlSpace.XmlResolver = Nothing
            xmlSpace.LoadXml(strGetSpace)

            Dim curDisk As Xml.XmlElement
            Dim space As Long
            curDisk = xmlSpace.SelectSingleNode("//disk[@name = '" & Dir.Substring(0, 2) & "']")

            space = CLng(curDisk.GetAttribute("freeSpace"))
            If space / 1024 < dataSpace Then
                m_err.SetError(kCesErrDmRepositoryLessSpace, m_err.GetErrMsg(ResourceExternal.LoadResString("R1060"), Dir), Me.ToString)
                Return False
            End If

            If Not NfsWrapper.Instance().copyToRepository(crepositoryId, Dir, WithHis) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance())
                Return False
            End If

            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(20109, e.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Same space check as BackUp against the given server; the server, port and credentials are
    ''' then passed on to UploadRepository along with Dir.
    ''' </summary>
    Public Function UploadFromLocal(ByVal Server As String, ByVal Port As Short, ByVal winUser As String, ByVal winUserPwd As String, ByVal Dir As String, Optional ByVal WithHis As Boolean = False) As Boolean
        Try
            '数据空间
            Dim dataSpace As Long
            dataSpace = 0
            If Not GetFilesInfo(dataSpace) Then
                Return False
            End If
            '历史空间
            If WithHis Then
                Dim hisSpace As Long
                hisSpace = 0
                If Not GetHistorySpace(hisSpace) Then
                    Return False
                End If
                dataSpace = dataSpace + hisSpace
            End If

            '检测目标服务器目的地址的剩余磁盘空间
            Dim strGetSpace As String = ""
            If Not NfsWrapper.Instance().getSpace(Server, Port, winUser, winUserPwd, strGetSpace) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance())
                Return False
            End If

            Dim xmlSpace As New Xml.XmlDocument
            xmlSpace.XmlResolver = Nothing
            xmlSpace.LoadXml(strGetSpace)

            Dim curDisk As Xml.XmlElement
            Dim space As Long
            curDisk = xmlSpace.SelectSingleNode("//disk[@name = '" & Dir.Substring(0, 2) & "']")

            space = CLng(curDisk.GetAttribute("freeSpace"))
            If space / 1024 < dataSpace Then
                m_err.SetError(kCesErrDmRepositoryLessSpace, m_err.GetErrMsg(ResourceExternal.LoadResString("R1060"), Dir), Me.ToString)
                Return False
            End If

            If Not NfsWrapper.Instance().UploadRepository(crepositoryId, Server, Port, winUser, winUserPwd, Dir, WithHis) Then
                m_err.CheckExecIsOk(NfsWrapper.Instance())
                Return False
            End If

            Return True
        Catch e As COMException
            m_err.SetError(e)
        Catch e As Exception
            m_err.SetError(20109, e.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Writes the value straight into WinUserPWd and commits, without encrypting it, so callers
    ''' pass text already produced by EncrpytWinUserPwd. The in-memory cWinUserPwd is not changed.
    ''' </summary>
    Public Function UpdatePwd(ByVal winUserPwd As String) As Boolean
        Try
            Dim params As New cESParams
            params.SetText(0, "WinUserPWd", winUserPwd)
            Dim params2 As New cESParams
            params2.SetInt(0, "REPOSITORY_ID", crepositoryId)
            m_oDba.UpdateTable("ES_DMREPOSITORY", params, params2)

            ' UpdateTable's return value is ignored; success is judged only by the error state
            ' that CheckExecIsOk reads from the accessor.
            If Not m_err.CheckExecIsOk(m_oDba) Then Exit Function

            If Not m_oDba.CommitTrans Then
                m_err.CheckExecIsOk(m_oDba)
                Exit Function
            End If

            UpdatePwd = True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(-1, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Order matters: the path conflict check runs while the id is still 0, storage folders exist
    ''' before any row references them, and the root folder must exist before the insert because its
    ''' id goes into FOLDER_ID.
    ''' </summary>
    Private Function SaveNewOnDba(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        'check phy path
        If Not CheckPhypathIsValid() Then Exit Function

        If Not CreatePhypathFolders() Then Exit Function

        If crepositoryId = 0 Then
            ' Takes one new id from the system id sequence; an id preset by the caller is kept.
            crepositoryId = DBPub.GetSysId(m_oDba, CESENUM_SYSID.kSysIdDmRepoId, 1)
            If Not m_err.CheckExecIsOk(DBPub) Then Exit Function
        End If

        csavedFolder = New DmFolder(m_oConnState)
        ' The root folder gets the repository name and is written through the same accessor, so it
        ' shares the caller's transaction.
        If Not csavedFolder.NewRoot(cname, dba) Then
            m_err.CheckExecIsOk(csavedFolder)
            Exit Function
        End If
        cfolderId = csavedFolder.folderId

        If Not SaveNew(dba) Then Exit Function

        '设置授权信息
        Dim dmauthlist As New DmAuthList(m_oConnState)
        ' Grants the logged-in user special authorisation, so the creator can manage the new
        ' repository.
        If Not dmauthlist.SaveSpecialAuthUsers(crepositoryId, CStr(m_oConnState.loginInfo.userId), dba) Then
            m_err.CheckExecIsOk(dmauthlist)
            Exit Function
        End If

        Return True
    End Function
    Private Function SaveNew(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        ' The creator always comes from the current login, overriding anything passed to Init.
        ccreatorId = m_oConnState.loginInfo.userId
        ccreatorName = m_oConnState.loginInfo.userName

        ' Parameter positions start at 0 and go up by one per column, so adding or removing a
        ' column only needs a matching i = i + 1.
        Dim i As Integer = -1
        Dim params As New cESParams
        i = i + 1
        params.SetInt(i, "REPOSITORY_ID", crepositoryId)
        i = i + 1
        params.SetInt(i, "FOLDER_ID", cfolderId)
        i = i + 1
        params.SetText(i, "NAME", cname)
        i = i + 1
        params.SetText(i, "SERVER", cserver)
        i = i + 1
        params.SetInt(i, "PORT", cport)
        i = i + 1
        params.SetText(i, "WinUser", cWinUser)
        i = i + 1
        params.SetText(i, "WinUserPWd", WinUserPwd)
        i = i + 1
        params.SetText(i, "PHYPATH", cphyPath)
        i = i + 1
        params.SetText(i, "REPOSITORY_DESC", cdesc)
        i = i + 1
        params.SetInt(i, "CREATOR_ID", ccreatorId)
        i = i + 1
        params.SetText(i, "CREATOR_NAME", ccreatorName)
        i = i + 1
        ' CREATE_TIME gets the text from DBPub.SqlFuncDateTime for this DBMS with the extra True
        ' flag, in place of ccreateTime, so the stored time does not come from this object.
        params.SetText(i, "CREATE_TIME", DBPub.SqlFuncDateTime(dba.DBMSType), True)
        i = i + 1
        params.SetInt(i, "HistoryPart", chistoryPart)
        i = i + 1
        params.SetInt(i, "HistoryRecords", chistoryRecords)
        i = i + 1
        ' Booleans are stored as 1 or 0, matching the "= 1" test in SetPropFromRs.
        params.SetInt(i, "ClearTempFile", Convert.ToInt32(IIf(cclearTempFile, 1, 0)))
        i = i + 1
        params.SetInt(i, "SetFileReadOnly", Convert.ToInt32(IIf(csetFileReadonly, 1, 0)))

        If Not dba.InsertTable("ES_DMREPOSITORY", params) Then
            m_err.CheckExecIsOk(dba)
            Exit Function
        End If

        Return True
    End Function
    ''' <summary>
    ''' Updates the editable columns only; PHYPATH, FOLDER_ID and the creator fields are never
    ''' changed here. A rename is carried over to the root folder's name on the same accessor.
    ''' </summary>
    Private Function SaveExistOnDba(ByVal dba As CLDBCommon.IDBAccessor) As Boolean
        Dim i As Integer = -1
        Dim params As New cESParams
        i = i + 1
        params.SetText(i, "NAME", cname)
        i = i + 1
        params.SetText(i, "SERVER", cserver)
        i = i + 1
        params.SetInt(i, "PORT", cport)
        i = i + 1
        params.SetText(i, "REPOSITORY_DESC", cdesc)
        i = i + 1
        params.SetText(i, "WinUser", cWinUser)
        i = i + 1
        params.SetText(i, "WinUserPWd", cWinUserPwd)
        i = i + 1
        params.SetInt(i, "HistoryPart", chistoryPart)
        i = i + 1
        params.SetInt(i, "HistoryRecords", chistoryRecords)
        i = i + 1
        params.SetInt(i, "ClearTempFile", Convert.ToInt32(IIf(cclearTempFile, 1, 0)))
        i = i + 1
        params.SetInt(i, "SetFileReadOnly", Convert.ToInt32(IIf(csetFileReadonly, 1, 0)))

        Dim params2 As New cESParams
        params2.SetInt(0, "REPOSITORY_ID", crepositoryId)
        ' The Boolean result is ignored; failure is detected through CheckExecIsOk just below.
        dba.UpdateTable("ES_DMREPOSITORY", params, params2)
        If Not m_err.CheckExecIsOk(dba) Then Exit Function

        '如果文档库的名称发生改变
        If cname <> csavedName Then
            ' Loads the root folder only if Delete or SaveNewOnDba has not cached it already.
            If csavedFolder Is Nothing Then
                csavedFolder = New DmFolder(m_oConnState)
                If Not csavedFolder.GetOne(cfolderId, CESENUM_DMFOLDER_FILTER.kFilterFolderId) Then
                    m_err.CheckExecIsOk(csavedFolder)
                    Exit Function
                End If
            End If
            csavedFolder.folderName = cname
            If Not csavedFolder.SaveExist(dba) Then
                m_err.CheckExecIsOk(csavedFolder)
                Exit Function
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Like SaveExistOnDba but also writes PHYPATH, saves a transfer log and commits by itself. It
    ''' does not refresh csavedName, so a rename stays "pending" for the next call.
    ''' </summary>
    Public Function saveTransfer() As Boolean
        Dim i As Integer = -1
        Dim params As New cESParams
        i = i + 1
        params.SetText(i, "NAME", cname)
        i = i + 1
        params.SetText(i, "SERVER", cserver)
        i = i + 1
        params.SetInt(i, "PORT", cport)
        i = i + 1
        params.SetText(i, "PHYPATH", cphyPath)
        i = i + 1
        params.SetText(i, "REPOSITORY_DESC", cdesc)

        i = i + 1
        params.SetText(i, "WinUser", cWinUser)
        i = i + 1
        params.SetText(i, "WinUserPWd", cWinUserPwd)
        i = i + 1
        params.SetInt(i, "HistoryPart", chistoryPart)
        i = i + 1
        params.SetInt(i, "HistoryRecords", chistoryRecords)
        i = i + 1
        params.SetInt(i, "ClearTempFile", Convert.ToInt32(IIf(cclearTempFile, 1, 0)))
        i = i + 1
        params.SetInt(i, "SetFileReadOnly", Convert.ToInt32(IIf(csetFileReadonly, 1, 0)))

        Dim params2 As New cESParams
        params2.SetInt(0, "REPOSITORY_ID", crepositoryId)
        m_oDba.UpdateTable("ES_DMREPOSITORY", params, params2)
        If Not m_err.CheckExecIsOk(m_oDba) Then Exit Function

        '如果文档库的名称发生改变
        If cname <> csavedName Then
            If csavedFolder Is Nothing Then
                csavedFolder = New DmFolder(m_oConnState)
                If Not csavedFolder.GetOne(cfolderId, CESENUM_DMFOLDER_FILTER.kFilterFolderId) Then
                    m_err.CheckExecIsOk(csavedFolder)
                    Exit Function
                End If
            End If
            csavedFolder.folderName = cname
            If Not csavedFolder.SaveExist(m_oDba) Then
                m_err.CheckExecIsOk(csavedFolder)
                Exit Function
            End If
        End If
        ' The transfer log is saved before the commit, and its description uses the new server and
        ' path.
        Dim log As DmLog = SaveLogForSave()
        log.Save()


        If Not m_oDba.CommitTrans Then
            m_err.CheckExecIsOk(m_oDba)
            Exit Function
        End If

        Return True
    End Function
    ''' <summary>
    ''' Only checks that the storage service answers a space query with the saved server
    ''' credentials; the reply text is discarded.
    ''' </summary>
    Private Function CheckPhypathExist() As Boolean
        '检查文档库的空间是否存在
        Dim mstrRepositorySpace As String = ""
        ' CShort throws OverflowException for ports above 32767, which Save then records as a
        ' generic Save error.
        If Not NfsWrapper.Instance().getSpace(cserver, CShort(cport), cWinUser, cWinUserPwd, mstrRepositorySpace) Then
            m_err.CheckExecIsOk(NfsWrapper.Instance())
            Exit Function
        End If

        Return True
    End Function

    ''' <summary>
    ''' Creates the repository root and then its trunk, history and baseline subfolders, stopping at
    ''' the first failure. Folders made before a failure are not removed here.
    ''' </summary>
    Private Function CreatePhypathFolders() As Boolean
        '在存储上创建物理目录
        If Not NfsWrapper.Instance().Mk(cserver, cport, cWinUser, cWinUserPwd, cphyPath, "") Then
            m_err.CheckExecIsOk(NfsWrapper.Instance())
            Exit Function
        End If

        If Not NfsWrapper.Instance().Mk(cserver, cport, cWinUser, cWinUserPwd, cphyPath, "trunk") Then
            m_err.CheckExecIsOk(NfsWrapper.Instance())
            Exit Function
        End If

        If Not NfsWrapper.Instance().Mk(cserver, cport, cWinUser, cWinUserPwd, cphyPath, "history") Then
            m_err.CheckExecIsOk(NfsWrapper.Instance())
            Exit Function
        End If

        If Not NfsWrapper.Instance().Mk(cserver, cport, cWinUser, cWinUserPwd, cphyPath, "baseline") Then
            m_err.CheckExecIsOk(NfsWrapper.Instance())
            Exit Function
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes the insert or update log immediately. It must be called before m_bExistsDb and
    ''' csavedName are refreshed, because both choose the wording.
    ''' </summary>
    Private Sub SaveLog()
        Dim log As New DmLog(m_oConnState)
        If Not m_bExistsDb Then
            Call log.SaveNewLog(ResourceExternal.LoadResString("R1045"), "", _
                                crepositoryId, CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kObjOpInsert, _
                                m_err.GetErrMsg(ResourceExternal.LoadResString("R1046"), cname), crepositoryId, "." & cfolderId & ".", "", 0)
        Else
            Dim desc As String = ResourceExternal.LoadResString("R1047")
            If cname <> csavedName Then
                ' The rename clause is added only when the name changed; GetErrMsg receives the
                ' old and new names either way to fill the placeholders.
                desc = desc & ResourceExternal.LoadResString("R1048")
            End If
            desc = m_err.GetErrMsg(desc, _
                                   csavedName, cname)
            Call log.SaveNewLog(ResourceExternal.LoadResString("R1049"), "", _
                                crepositoryId, CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpUpdate, _
                                desc, crepositoryId, "." & cfolderId & ".", "", 0)
        End If
    End Sub

    ''' <summary>
    ''' Builds but does not save the delete entry, so Delete can hand it to DmFolder.Delete and save
    ''' it only after that succeeds.
    ''' </summary>
    Private Function SaveLogForDelete() As DmLog
        Dim log As New DmLog(m_oConnState)
        log.NewLog(ResourceExternal.LoadResString("R1050"), "", _
                        crepositoryId, CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kObjOpDelete, _
                        m_err.GetErrMsg(ResourceExternal.LoadResString("R1051"), cname), crepositoryId, "." & cfolderId & ".", "", 0)

        Return log
    End Function

    ''' <summary>
    ''' Returns an unsaved backup entry whose text includes the repository name and target
    ''' directory; BackUp saves it.
    ''' </summary>
    Private Function SaveLogForBackUp(ByVal Dir As String) As DmLog
        Dim log As New DmLog(m_oConnState)
        log.NewLog(ResourceExternal.LoadResString("R1061"), "", _
                        crepositoryId, CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpBackup, _
                        m_err.GetErrMsg(ResourceExternal.LoadResString("R1062"), cname, Dir), crepositoryId, "." & cfolderId & ".", "", 0)

        Return log
    End Function
    ''' <summary>
    ''' Returns an unsaved transfer entry naming the repository, server and physical path;
    ''' saveTransfer saves it. The resource calls here take inline default text as a second
    ''' argument.
    ''' </summary>
    Private Function SaveLogForSave() As DmLog
        Dim log As New DmLog(m_oConnState)
        log.NewLog(ResourceExternal.LoadResString("R0", "文档库-转移"), "", _
                        crepositoryId, CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpTransfer, _
                        m_err.GetErrMsg(ResourceExternal.LoadResString("R1064", "把文档库 @ 转移到机器 @ 的目录 @ 下"), cname, cserver, cphyPath), crepositoryId, "." & cfolderId & ".", "", 0)

        Return log
    End Function
End Class
End Namespace
