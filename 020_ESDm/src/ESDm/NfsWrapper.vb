' Gives callers one object for moving document files and whole repository folders through a
' ClESNfs.NFS_Cmd client, addressed by repository id or by explicit server details. Connect must
' run first: it builds a database accessor from the connection state, reads the system password
' from ES_SysInfo and marks the wrapper initialised. Each transfer method then logs in to the
' client lazily through NfsLogin with that password. Repository-based methods turn an id into
' server, port, account and physical path through getRepository, getServerPort and combinePhyPath
' before calling the client. Failures are reported as a False result plus the shared error object
' exposed through err, errNumber, errDescription and source.
Imports CLDBCommon
Imports ClESNfs

Namespace ESDm
Public Class NfsWrapper
    ''' <summary>
    ''' Raised only by the repository-based DownFile, after a successful download, with the local
    ''' folder and file name joined by a backslash.
    ''' </summary>
    Public Event FileDownloaded(repositoryId As Integer, filePath As String) '文档文件下载成功
    ''' <summary>
    ''' Error state shared by every method; most public methods call Reset first so that, after a
    ''' call, it describes only that call. The server-based DownFile overload does not reset it
    ''' itself.
    ''' </summary>
    Protected m_err As New CesError

    ''' <summary>
    ''' Set to True only when Connect has read the system password; while True, Connect with the
    ''' same server, port, db and token returns at once.
    ''' </summary>
    Dim m_Inited As Boolean = False
    ''' <summary>
    ''' Cleared by Connect so that the next operation logs in again, using the password read by that
    ''' connection.
    ''' </summary>
    Dim m_NFS_Logined As Boolean = False
    Dim accessorCreator As New CLDBCommon.cDBAccessorCreator '创建DBAccessor的工厂类
    Protected m_oConnState As CESTypeConnState
    Protected m_oDba As CLDBCommon.IDBAccessor
    ''' <summary>
    ''' Filled by Connect from ES_SysInfo and used by NfsLogin as the password of the "system"
    ''' account.
    ''' </summary>
    Dim m_sysPwd As String = ""
    ''' <summary>
    ''' One client shared by all operations; after a failed call its ErrNumber and ErrDesc are
    ''' copied into m_err.
    ''' </summary>
    Dim m_nfs As New ClESNfs.NFS_Cmd
    Dim m_DBPub As New DBPub
    Public ReadOnly Property err() As ICesError
        Get
            Return m_err
        End Get
    End Property

    Public ReadOnly Property errNumber() As Integer
        Get
            Return m_err.ErrNumber
        End Get
    End Property

    Public ReadOnly Property errDescription() As String
        Get
            Return m_err.ErrDescription
        End Get
    End Property
    Public ReadOnly Property source() As String
        Get
            Return m_err.Source
        End Get
    End Property
    ''' <summary>
    ''' DownFile appends this to the port in its connection-failure message when it is not zero.
    ''' </summary>
    Public ReadOnly Property dataPort As Integer
        Get
            Return m_nfs.DataPort
        End Get
    End Property

    ''' <summary>
    ''' The Static local is created on the first call, so every later call returns that same wrapper
    ''' and its login state.
    ''' </summary>
    Public Shared Function Instance() As NfsWrapper
        Static singleObj As New NfsWrapper
        Return singleObj
    End Function

    Public Function Connect(connState As CESTypeConnState) As Boolean
        Try
            ' Only server, port, db and token are compared, so a new state differing only in proxy
            ' or other fields keeps the existing accessor and password.
            If m_Inited Then
                If connState.server = m_oConnState.server AndAlso connState.port = m_oConnState.port _
                     AndAlso connState.db = m_oConnState.db AndAlso connState.token = m_oConnState.token Then
                    Return True
                End If
            End If
            ' Flags are cleared before any check so that a failed reconnect leaves the wrapper
            ' uninitialised and forces a fresh client login later.
            m_NFS_Logined = False
            m_Inited = False
            ' An unassigned connection state is rejected with error 10000 before any of the state
            ' is stored.
            If connState.assigned = CONN_ASSIGNED_ENUM.assigned_no Then
                m_err.SetError(10000, ResourceExternal.LoadResString("R1052"), Me.ToString())
                Return False
            End If
            ' The state is kept before the accessor is built because NfsLogin and getRepository
            ' read it later; isLocal counts as true when non-zero, and appNo 2 or 3 sets the
            ' accessor's app flag.
            m_oConnState = connState
            m_oDba = accessorCreator.CreateAccessor( _
            m_oConnState.server,
            m_oConnState.port,
            m_oConnState.proxy,
            m_oConnState.db,
            m_oConnState.token,
            m_oConnState.dbmsType,
            m_oConnState.isLocal <> 0,
            m_oConnState.loginInfo.appNo = 2 OrElse m_oConnState.loginInfo.appNo = 3,
            m_oConnState.loginInfo.sesId,
            Nothing)
            '获取 sysPwd
            Dim rs As IESRecordset
            ' Empty parameters mean no filter, so the first row of ES_SysInfo in ESSystem supplies
            ' the password.
            Dim params As New cESParams()
            rs = m_oDba.SelectTable("ES_SysInfo",
                                "sysPwd",
                                params,
                                Nothing,
                                "ESSystem",
                                Nothing, Nothing)
            ' No row means no password; the R1063 error is set and m_Inited stays False.
            If rs.eof Then
                m_err.SetError(-1, ResourceExternal.LoadResString("R1063"), "")
                Return False
            End If
            ' A missing or null sysPwd field yields "".
            m_sysPwd = rs.fieldsText("sysPwd", "")
            m_Inited = True
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(kCesErrNfsWrapperFnConnect, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Logs in at most once per connection; the flag is set only after LogIn returns, so an
    ''' exception leaves it False and the next call retries. CShort throws for ports above 32767,
    ''' e.g. 40000, and the caller's generic catch records that.
    ''' </summary>
    Private Sub NfsLogin()
        If Not m_NFS_Logined Then
            m_nfs.LogIn(m_oConnState.server, CShort(m_oConnState.port), m_oConnState.getProxyInfo(), "", "system", m_sysPwd)
            m_NFS_Logined = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the target as root + "\" + relativePath with no separator checks, e.g. "D:\repo" and
    ''' "a\b" give "D:\repo\a\b", while a root of "D:\repo\" would give a doubled backslash.
    ''' </summary>
    Public Function Mk(nfsServer As String,
                       nfsPort As Integer,
                       nfsWinUser As String,
                       nfsWinUserPwd As String,
                       root As String,
                       relativePath As String) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            If Not m_nfs.Mk(nfsServer, CShort(nfsPort), nfsWinUser, nfsWinUserPwd, root + "\" + relativePath, False) Then
                ' The client's own error number and text are passed on as the result of this call.
                m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(kCesErrNfsWrapperFnMk, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 上传文档文件
    ''' </summary>
    ''' <param name="repositoryId"></param>
    ''' <param name="localPath">要上传的本地文件完整路径</param>
    ''' <param name="relativePath">文档文件相对于仓库物理路径的相对路径</param>
    ''' <returns>False,True</returns>
    ''' <remarks></remarks>
    Public Function UploadFile(repositoryId As Integer, localPath As String, relativePath As String) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            Dim server = ""
            Dim port As Integer = 0
            Dim sWinNfsUser As String = ""
            Dim sWinNfsUserPwd As String = ""
            Dim relativeFilePath As String = ""
            ' When the repository cannot be found, getServerPort has already recorded the error.
            If Not getServerPort(repositoryId, relativePath, server, port, sWinNfsUser, sWinNfsUserPwd, relativeFilePath) Then
                Return False
            End If
            ' relativeFilePath holds the full physical path on the repository server, produced by
            ' combinePhyPath.
            If Not m_nfs.Upload(server, CShort(port), sWinNfsUser, sWinNfsUserPwd, localPath, relativeFilePath, False, 0) Then
                m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(kCesErrNfsWrapperFnUploadFile, e.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Both paths are resolved against the same repository, so the second lookup overwrites server,
    ''' port and account with the same values and a rename never crosses repositories.
    ''' </summary>
    Public Function RenameFile(repositoryId As Integer, oldRelativePath As String, relativePath As String) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            Dim server = ""
            Dim port As Integer = 0
            Dim sWinNfsUser As String = ""
            Dim sWinNfsUserPwd As String = ""
            Dim newPhyPath As String = ""
            Dim oldPhyPath As String = ""
            If Not getServerPort(repositoryId, oldRelativePath, server, port, sWinNfsUser, sWinNfsUserPwd, oldPhyPath) Then
                Return False
            End If
            If Not getServerPort(repositoryId, relativePath, server, port, sWinNfsUser, sWinNfsUserPwd, newPhyPath) Then
                Return False
            End If
            If Not m_nfs.RenameFile(server, CShort(port), sWinNfsUser, sWinNfsUserPwd, oldPhyPath, newPhyPath) Then
                m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(kCesErrNfsWrapperFnRenameFile, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 下载文档文件
    ''' </summary>
    ''' <param name="repositoryId"></param>
    ''' <param name="localFolder">下载的文档文件存放到本地文件夹</param>
    ''' <param name="localFileName">下载的文档文件名称</param>
    ''' <param name="relativePath">文档文件相对于仓库物理路径的相对路径</param>
    ''' <returns>False,True</returns>
    ''' <remarks></remarks>
    Public Function DownFile(repositoryId As Integer, localFolder As String, localFileName As String, relativePath As String) As Boolean
        ' Resolves the repository, then delegates to the server-based overload, which performs the
        ' login, the removal of the old local file and the transfer.
        Try
            m_err.Reset()
            Dim server = ""
            Dim port As Integer = 0
            Dim sWinNfsUser As String = ""
            Dim sWinNfsUserPwd As String = ""
            Dim relativeFilePath As String = ""
            If Not getServerPort(repositoryId, relativePath, server, port, sWinNfsUser, sWinNfsUserPwd, relativeFilePath) Then
                Return False
            End If
            ' The Integer port from the repository is narrowed with CShort, so values above 32767
            ' end in the generic catch.
            If Not DownFile(server, CShort(port), sWinNfsUser, sWinNfsUserPwd, relativeFilePath, localFolder, localFileName) Then
                Return False
            End If
            ' Listeners are told only after the overload returned True.
            RaiseEvent FileDownloaded(repositoryId, localFolder + "\" + localFileName)
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(kCesErrNfsWrapperFnDownFile, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 下载
    ''' </summary>
    ''' <param name="server"></param>
    ''' <param name="port"></param>
    ''' <param name="winUser"></param>
    ''' <param name="winUserPwd"></param>
    ''' <param name="phyPath"></param>
    ''' <param name="localFolder"></param>
    ''' <param name="localFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DownFile(server As String, port As Int16, winUser As String, winUserPwd As String, phyPath As String, localFolder As String, localFileName As String) As Boolean
        Try
            NfsLogin()
            Try
                ' An existing local copy is removed first, clearing read-only so Delete does not
                ' fail on it; any failure here stops the call before the transfer starts.
                Dim fi As New IO.FileInfo(localFolder + "\" + localFileName)
                If fi.Exists Then
                    fi.IsReadOnly = False
                    fi.Delete()
                End If
                fi = Nothing
            Catch e As System.Security.SecurityException
                ' Security failures are recorded with number -1; other IO errors use the download
                ' error code.
                m_err.SetError(e, -1)
                Return False
            Catch e As System.Exception
                m_err.SetError(kCesErrNfsWrapperFnDownFile, e.Message, "")
                Return False
            End Try
            If Not m_nfs.Download(server, port, winUser, winUserPwd, phyPath, localFolder, localFileName, False, 0) Then
                ' When the client reports failure with ErrNumber 0, nothing is recorded here and
                ' the method only returns False.
                If Not m_nfs.ErrNumber = 0 Then
                    ' These two codes are reported as the service on the server not running or the
                    ' port not being open; with port 21 and DataPort 2000 the message shows
                    ' "21,2000".
                    If m_nfs.ErrNumber = 10061 _
                        Or m_nfs.ErrNumber = 10060 Then
                        Dim tmpPort As String = CStr(port)
                        If m_nfs.DataPort <> 0 Then
                            tmpPort &= "," & m_nfs.DataPort
                        End If
                        m_err.CheckExecIsOk(kCesErrNfsWrapperServerPort,
                                            ResourceExternal.LoadResString("R0", "[" & server & "]上面的服务未启动或端口号[" & tmpPort & "]未开放。"), Me.ToString())
                    ElseIf m_nfs.ErrNumber = 10035 Then
                        ' This code is reported as the document or folder not existing, under the
                        ' download error code.
                        m_err.CheckExecIsOk(kCesErrNfsWrapperDownLoad,
                                            ResourceExternal.LoadResString("R0", "文档或目录不存在。"), Me.ToString())

                    Else
                        ' Any other code is passed through with the client's own description.
                        m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    End If
                End If
                Return False
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(kCesErrNfsWrapperFnDownFile, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Source and target are both resolved in the same repository, and the copy runs on that
    ''' repository's server.
    ''' </summary>
    Public Function CopyFileTo(repositoryId As Integer, fromPath As String, copyToPath As String) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            Dim server = ""
            Dim port As Integer = 0
            Dim sWinNfsUser As String = ""
            Dim sWinNfsUserPwd As String = ""
            Dim fromPhyPath As String = ""
            Dim toPhyPath As String = ""
            If Not getServerPort(repositoryId, fromPath, server, port, sWinNfsUser, sWinNfsUserPwd, fromPhyPath) Then
                Return False
            End If
            If Not getServerPort(repositoryId, copyToPath, server, port, sWinNfsUser, sWinNfsUserPwd, toPhyPath) Then
                Return False
            End If
            If Not m_nfs.Copy(server, CShort(port), sWinNfsUser, sWinNfsUserPwd, fromPhyPath, toPhyPath) Then
                m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(kCesErrNfsWrapperFnCopyFileTo, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The relative path is joined with the repository's physical path and that file is deleted on
    ''' the repository server.
    ''' </summary>
    Public Function DeleteFile(repositoryId As Integer, relativePath As String) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            Dim server = ""
            Dim port As Integer = 0
            Dim sWinNfsUser As String = ""
            Dim sWinNfsUserPwd As String = ""
            Dim phyPath As String = ""
            If Not getServerPort(repositoryId, relativePath, server, port, sWinNfsUser, sWinNfsUserPwd, phyPath) Then
                Return False
            End If
            If Not m_nfs.DelFile(server, CShort(port), sWinNfsUser, sWinNfsUserPwd, phyPath) Then
                m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(kCesErrNfsWrapperFnDeleteFile, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Only the old path is resolved against the repository; newPhyPath is passed to the client
    ''' unchanged, so it is not joined with the repository path.
    ''' </summary>
    Public Function RenameFolder(repositoryId As Integer, relativePath As String, newPhyPath As String) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            Dim server = ""
            Dim port As Integer = 0
            Dim sWinNfsUser As String = ""
            Dim sWinNfsUserPwd As String = ""
            Dim phyPath As String = ""
            If Not getServerPort(repositoryId, relativePath, server, port, sWinNfsUser, sWinNfsUserPwd, phyPath) Then
                Return False
            End If
            If Not m_nfs.RenameFolder(server, CShort(port), sWinNfsUser, sWinNfsUserPwd, phyPath, newPhyPath) Then
                m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(kCesErrNfsWrapperFnRenameFolder, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 获取容量信息
    ''' </summary>
    ''' <param name="nfsServer"></param>
    ''' <param name="nfsPort"></param>
    ''' <param name="nfsWinUser"></param>
    ''' <param name="nfsWinUserPwd"></param>
    ''' <param name="nfsSpaceInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getSpace(nfsServer As String,
                         nfsPort As Int16,
                         nfsWinUser As String,
                         nfsWinUserPwd As String, ByRef nfsSpaceInfo As String) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            ' Success is judged by ErrNumber rather than a return value, and nfsSpaceInfo is
            ' assigned before that check, so it holds whatever ListDisk returned even on failure.
            nfsSpaceInfo = m_nfs.ListDisk(nfsServer, nfsPort, nfsWinUser, nfsWinUserPwd)
            If Not m_nfs.ErrNumber = 0 Then
                m_err.SetError(m_nfs.ErrNumber, m_nfs.ErrDesc, "")
                Return False
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            ' 20208 is the code used for unexpected exceptions here and in the four repository
            ' copy methods.
            m_err.SetError(20208, e.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 备份仓库
    ''' </summary>
    ''' <param name="RepositoryId"></param>
    ''' <param name="BackUpPath"></param>
    ''' <param name="withHis"></param>
    ''' <returns></returns>
    ''' <remarks>带历史的，复制整个仓库目录；不带历史的，只复制trunk文件夹。</remarks>
    Public Function backRepository(RepositoryId As Integer, BackUpPath As [String], Optional withHis As Boolean = False) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            ' getRepository records the lookup error itself; the R1043 message with the id is set
            ' only when it left nothing.
            Dim repository As DmRepository = getRepository(RepositoryId)
            If repository Is Nothing Then
                If Not m_err.HasError() Then
                    m_err.SetError(-1, m_err.GetErrMsg(ResourceExternal.LoadResString("R1043"), RepositoryId), "")
                End If
                Return False
            End If
            ' With history the whole repository folder is copied; without it only the trunk
            ' subfolder, both into BackUpPath on the repository's server.
            If withHis Then
                If Not m_nfs.CopyFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath, BackUpPath) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
            Else
                If Not m_nfs.CopyFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath + "\trunk", BackUpPath) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(20208, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 本地仓库拷贝到其他服务器（上传）
    ''' </summary>
    ''' <param name="RepositoryId"></param>
    ''' <param name="BackUpPath"></param>
    ''' <param name="withHis"></param>
    ''' <returns></returns>
    ''' <remarks>带历史的，复制整个仓库目录；不带历史的，只复制trunk文件夹。</remarks>
    Public Function copyOnRepository(RepositoryId As Integer, BackUpPath As [String], Optional withHis As Boolean = False) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            Dim repository As DmRepository = getRepository(RepositoryId)
            If repository Is Nothing Then
                If Not m_err.HasError() Then
                    m_err.SetError(-1, m_err.GetErrMsg(ResourceExternal.LoadResString("R1043"), RepositoryId), "")
                End If
                Return False
            End If
            ' With history, trunk, history and baseline are copied in that order into the same
            ' BackUpPath; the first failure returns at once, leaving folders already copied in
            ' place.
            If withHis Then
                If Not m_nfs.CopyFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath + "\trunk", BackUpPath) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
                If Not m_nfs.CopyFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath + "\history", BackUpPath) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
                If Not m_nfs.CopyFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath + "\baseline", BackUpPath) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
            Else
                If Not m_nfs.CopyFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath + "\trunk", BackUpPath) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(20208, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 复制到新仓库上（下载）
    ''' </summary>
    ''' <param name="RepositoryId"></param>
    ''' <param name="BackUpPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function copyToRepository(RepositoryId As Integer, BackUpPath As [String], Optional withHis As Boolean = False) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            Dim repository As DmRepository = getRepository(RepositoryId)
            If repository Is Nothing Then
                If Not m_err.HasError() Then
                    m_err.SetError(-1, m_err.GetErrMsg(ResourceExternal.LoadResString("R1043"), RepositoryId), "")
                End If
                Return False
            End If
            If withHis Then
                ' Same folder order as copyOnRepository, but each folder is fetched from the
                ' repository server with DownloadFolder into BackUpPath.
                If Not m_nfs.DownloadFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath + "\trunk", BackUpPath, True, 0, 0) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
                If Not m_nfs.DownloadFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath + "\history", BackUpPath, True, 0, 0) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
                If Not m_nfs.DownloadFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath + "\baseline", BackUpPath, True, 0, 0) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
            Else
                If Not m_nfs.DownloadFolder(repository.server, CShort(repository.port), repository.WinUser, repository.WinUserPwd, repository.phyPath + "\trunk", BackUpPath, True, 0, 0) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(20208, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    '''  从本地上传仓库到外部机器上
    ''' </summary>
    ''' <param name="RepositoryId"></param>
    ''' <param name="BackUpPath"></param>
    ''' <param name="withHis"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UploadRepository(RepositoryId As Integer, server As String, port As Int16, winUser As String, winUserPwd As String, BackUpPath As [String], Optional withHis As Boolean = False) As Boolean
        Try
            m_err.Reset()
            NfsLogin()
            Dim repository As DmRepository = getRepository(RepositoryId)
            If repository Is Nothing Then
                If Not m_err.HasError() Then
                    m_err.SetError(-1, m_err.GetErrMsg(ResourceExternal.LoadResString("R1043"), RepositoryId), "")
                End If
                Return False
            End If
            If withHis Then
                ' The source folders come from repository.phyPath, while the target server, port
                ' and account are the caller's; the repository's own server settings are not used
                ' here.
                If Not m_nfs.UploadFolder(server, port, winUser, winUserPwd, repository.phyPath + "\trunk", BackUpPath, True, 0, 0) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
                If Not m_nfs.UploadFolder(server, port, winUser, winUserPwd, repository.phyPath + "\history", BackUpPath, True, 0, 0) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
                If Not m_nfs.UploadFolder(server, port, winUser, winUserPwd, repository.phyPath + "\baseline", BackUpPath, True, 0, 0) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
            Else
                If Not m_nfs.UploadFolder(server, port, winUser, winUserPwd, repository.phyPath + "\trunk", BackUpPath, True, 0, 0) Then
                    m_err.CheckExecIsOk(m_nfs.ErrNumber, m_nfs.ErrDesc, Me.ToString)
                    Return False
                End If
            End If
            Return True
        Catch e As System.Runtime.InteropServices.COMException
            m_err.SetError(e)
        Catch e As System.Exception
            m_err.SetError(20208, e.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Fills all ByRef outputs only on success; on failure they keep the caller's values and m_err
    ''' holds the reason.
    ''' </summary>
    Private Function getServerPort(ByVal repositoryId As Integer, ByVal relativePath As String, ByRef server As String, ByRef port As Integer, ByRef winUser As String, ByRef winUserPwd As String, ByRef phyPath As String) As Boolean
        Dim repository As DmRepository = getRepository(repositoryId)
        If repository Is Nothing Then
            ' The generic not-found message is a fallback for when getRepository did not record a
            ' more specific error.
            If Not m_err.HasError() Then
                m_err.SetError(-1, m_err.GetErrMsg(ResourceExternal.LoadResString("R1043"), repositoryId), "")
            End If
            Return False
        End If
        server = repository.server
        port = repository.port
        winUser = repository.WinUser
        winUserPwd = repository.WinUserPwd
        ' phyPath is the repository's physical path joined with relativePath, not the relative
        ' path itself.
        phyPath = combinePhyPath(repository.phyPath, relativePath)
        Return True
    End Function

    ''' <summary>
    ''' Joins with exactly one backslash: "D:\repo" + "a.txt" and "D:\repo\" + "\a.txt" both give
    ''' "D:\repo\a.txt". An empty or null relativePath returns basePath unchanged; an empty basePath
    ''' with a non-empty relativePath throws on the index.
    ''' </summary>
    Private Function combinePhyPath(ByVal basePath As String, ByVal relativePath As String) As String
        Dim result As String = basePath
        If Not String.IsNullOrEmpty(relativePath) Then
            If Not result(result.Length - 1) = "\" AndAlso Not relativePath(0) = "\" Then
                result += "\"
            ElseIf result(result.Length - 1) = "\" AndAlso relativePath(0) = "\" Then
                result = result.Substring(0, result.Length - 1)
            End If
            result += relativePath
        End If
        Return result
    End Function

    ''' <summary>
    ''' A new DmRepository is created for each lookup using the stored connection state, so Connect
    ''' must have run; when GetOne fails its error is copied into m_err and Nothing is returned.
    ''' </summary>
    Private Function getRepository(repositoryId As Integer) As DmRepository
        Dim repository As New DmRepository(m_oConnState, "")
        If Not repository.GetOne(repositoryId) Then
            m_err.CheckExecIsOk(repository)
            Return Nothing
        End If
        Return repository
    End Function
End Class
End Namespace
