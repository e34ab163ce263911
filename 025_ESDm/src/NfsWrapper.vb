' Wraps one ClESNfs.NFS_Cmd so callers can create folders and upload, download, rename, copy and
' delete files by repository id and relative path, and can back up or restore whole repositories.
' Connect must run first: it stores the connection state, opens a database accessor and reads the
' system password. NfsCmdLogin then uses that password to log the command object in lazily, once,
' before the first NFS operation. Repository calls resolve the id through GetRepositoryPhyInfo,
' which loads the DmRepository row, rejects '..' segments and joins the repository's physical path
' with the relative path. Operations report failure by returning False, with what details are
' available recorded in m_err.
Imports System.Runtime.InteropServices
Imports CLDBCommon

Public Class NfsWrapper
    ''' <summary>
    ''' Raised only by the repository-id overload of DownFile, and only after the download
    ''' succeeded. The path passed is localFolder &amp; "\" &amp; localFileName.
    ''' </summary>
    Public Event FileDownloaded(ByVal repositoryId As Integer, ByVal filePath As String)

    ''' <summary>
    ''' Shared by every member. Most public operations call Reset first, so it normally describes
    ''' only the latest operation.
    ''' </summary>
    Protected m_err As New CesError
    ''' <summary>
    ''' Set only after Connect has read sysPwd. Connect reads it to decide whether an identical
    ''' connection can be reused.
    ''' </summary>
    Private m_bConnected As Boolean = False
    ''' <summary>
    ''' Cleared by every Connect that does not return early, so the next NFS operation logs in again
    ''' against the new server with the new password.
    ''' </summary>
    Private m_bNfsCmdLogined As Boolean = False
    Private m_oDBAccessorCreator As New cDBAccessorCreator
    ''' <summary>
    ''' Last connection state that Connect accepted. It supplies the login server and port, and
    ''' every DmRepository built in GetRepository receives it.
    ''' </summary>
    Protected m_oConnState As CESTypeConnState
    Protected m_oDba As IDBAccessor
    ''' <summary>
    ''' Value of ES_SysInfo.sysPwd, used as the password for the "system" login in NfsCmdLogin.
    ''' </summary>
    Private m_sPwd As String = ""

    ''' <summary>
    ''' One command object serves every operation. Its ErrNumber and ErrDesc are read right after
    ''' each call, before any other NFS call can replace them.
    ''' </summary>
    Private m_oNfsCmd As New ClESNfs.NFS_Cmd

    Public ReadOnly Property err() As ICesError
        Get
            Return m_err
        End Get
    End Property
    Public ReadOnly Property errNumber() As Integer
        Get
            Return Me.m_err.ErrNumber
        End Get
    End Property
    Public ReadOnly Property errDescription() As String
        Get
            Return Me.m_err.ErrDescription
        End Get
    End Property
    Public ReadOnly Property dataPort As Integer
        Get
            Return m_oNfsCmd.DataPort
        End Get
    End Property
    Public ReadOnly Property source() As String
        Get
            Return Me.m_err.Source
        End Get
    End Property

    ''' <summary>
    ''' A VB Static local is initialized once, on the first call, so all callers share one wrapper
    ''' and therefore one connection state, login and error object.
    ''' </summary>
    Public Shared Function Instance() As NfsWrapper
        Static oInstance As New NfsWrapper
        Return oInstance
    End Function

    ''' <summary>
    ''' Returns True at once if already connected with the same server, port, db and token.
    ''' Otherwise it rebuilds the accessor and reloads the password. Differences in other fields,
    ''' such as loginInfo, do not force a reconnect.
    ''' </summary>
    Public Function Connect(ByVal connState As CESTypeConnState) As Boolean
        Try

            If Me.m_bConnected = True Then
                If connState.server = Me.m_oConnState.server AndAlso connState.port = Me.m_oConnState.port AndAlso connState.db = Me.m_oConnState.db AndAlso connState.token = Me.m_oConnState.token Then
                    Return True
                End If
            End If

            ' Both flags are cleared before any check, so any failure below leaves the wrapper
            ' unconnected and forces a fresh NFS login later.
            Me.m_bNfsCmdLogined = False
            Me.m_bConnected = False

            ' An unassigned state is rejected before m_oConnState is replaced, so the previous
            ' state stays stored, although the wrapper is now marked unconnected.
            If connState.assigned = 0 Then
                Me.m_err.SetError(10000, ResourceExternal.LoadResString("R1052"), Me.ToString)
                Return False
            End If

            Me.m_oConnState = connState

            ' A non-zero isLocal becomes True. An appNo of 2 or 3 becomes True and any other appNo
            ' becomes False.
            Me.m_oDba = Me.m_oDBAccessorCreator.CreateAccessor(Me.m_oConnState.server, Me.m_oConnState.port, Me.m_oConnState.db, _
                Me.m_oConnState.token, If(Me.m_oConnState.isLocal = 0, False, True), _
                 If(Me.m_oConnState.loginInfo.appNo = 2 OrElse Me.m_oConnState.loginInfo.appNo = 3, True, False), Me.m_oConnState.loginInfo.sesId)

            Dim oRs As IESRecordset
            Dim oParams As New cESParams
            ' Selects with an empty parameter set. Only the first row is read, and an empty result
            ' fails the connect.
            oRs = Me.m_oDba.SelectTable("ES_SysInfo", "sysPwd", oParams)

            If oRs.eof = True Then
                Me.m_err.SetError(-1, ResourceExternal.LoadResString("R1063"), "")
                Return False
            Else
                Me.m_sPwd = oRs.fieldsText("sysPwd")
            End If

            Me.m_bConnected = True
            Return True

        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oE As Exception
            Me.m_err.SetError(kCesErrNfsWrapperFnConnect, oE.Message, "")
        End Try
        Return False


    End Function

    ''' <summary>
    ''' Needs Connect to have stored the state and password. The flag is set only after LogIn
    ''' returns, so a LogIn that throws is retried on the next operation. CShort throws
    ''' OverflowException for ports above 32767, and callers' generic handlers turn that into their
    ''' own error codes.
    ''' </summary>
    Private Sub NfsCmdLogin()
        If Me.m_bNfsCmdLogined = False Then
            Me.m_oNfsCmd.LogIn(Me.m_oConnState.server, CShort(Me.m_oConnState.port), "", "system", Me.m_sPwd)
            Me.m_bNfsCmdLogined = True
        End If
    End Sub
    ''' <summary>
    ''' Unlike the repository methods, this takes the server details directly and builds the path as
    ''' root &amp; "\" &amp; relativePath without GetPhyPath's joining rules. For example, root
    ''' "D:\r\" and "a" give "D:\r\\a".
    ''' </summary>
    Public Function Mk(ByVal nfsServer As String, ByVal nfsPort As Integer, ByVal nfsWinUser As String, ByVal nfsWinUserPwd As String, ByVal root As String, ByVal relativePath As String) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            ' The '..' check runs after login, so a rejected path still leaves the command object
            ' logged in.
            If Me.HasParentSegment(relativePath) Then
                Me.m_err.SetError(20210, ResourceExternal.LoadResString("R0", "文档或目录不存在。"), "")
                Return False
            End If
            If Me.m_oNfsCmd.Mk(nfsServer, CShort(nfsPort), nfsWinUser, nfsWinUserPwd, root & "\" & relativePath, False) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oE As Exception
            Me.m_err.SetError(kCesErrNfsWrapperFnMk, oE.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resolves relativePath inside the repository, then uploads localPath to that physical path on
    ''' the repository's own server using its stored Windows user.
    ''' </summary>
    Public Function UploadFile(ByVal repositoryId As Integer, ByVal localPath As String, ByVal relativePath As String) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            Dim nfsServer As String = ""
            Dim nfsPort As Integer = 0
            Dim phyPath As String = ""
            Dim nfsWinUser As String = ""
            Dim nfsWinUserPwd As String = ""
            If Me.GetRepositoryPhyInfo(repositoryId, relativePath, nfsServer, nfsPort, nfsWinUser, nfsWinUserPwd, phyPath) = False Then
                Return False
            End If
            If Me.m_oNfsCmd.Upload(nfsServer, CShort(nfsPort), nfsWinUser, nfsWinUserPwd, localPath, phyPath, False) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oE As Exception
            Me.m_err.SetError(kCesErrNfsWrapperFnUploadFile, oE.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Both paths are resolved in the same repository. The second lookup overwrites the server
    ''' details with the same values. A bad id, or '..' in either path, fails before any NFS call.
    ''' </summary>
    Public Function RenameFile(ByVal repositoryId As Integer, ByVal oldRelativePath As String, ByVal relativePath As String) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            Dim nfsServer As String = ""
            Dim nfsPort As Integer = 0
            Dim phyPath As String = ""
            Dim nfsWinUser As String = ""
            Dim nfsWinUserPwd As String = ""
            Dim oldPhyPath As String = ""
            If Me.GetRepositoryPhyInfo(repositoryId, oldRelativePath, nfsServer, nfsPort, nfsWinUser, nfsWinUserPwd, oldPhyPath) = False Then
                Return False
            End If
            If Me.GetRepositoryPhyInfo(repositoryId, relativePath, nfsServer, nfsPort, nfsWinUser, nfsWinUserPwd, phyPath) = False Then
                Return False
            End If
            If Me.m_oNfsCmd.RenameFile(nfsServer, CShort(nfsPort), nfsWinUser, nfsWinUserPwd, oldPhyPath, phyPath) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oE As Exception
            Me.m_err.SetError(kCesErrNfsWrapperFnRenameFile, oE.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' This overload does no login itself. The server overload it calls logs in before downloading.
    ''' </summary>
    Public Function DownFile(ByVal repositoryId As Integer, ByVal localFolder As String, ByVal localFileName As String, ByVal relativePath As String) As Boolean
        Try
            Me.m_err.Reset()
            Dim nfsServer As String = ""
            Dim nfsPort As Integer = 0
            Dim phyPath As String = ""
            Dim nfsWinUser As String = ""
            Dim nfsWinUserPwd As String = ""
            If Me.GetRepositoryPhyInfo(repositoryId, relativePath, nfsServer, nfsPort, nfsWinUser, nfsWinUserPwd, phyPath) = False Then
                Return False
            End If
            ' Passing a Short port selects the server-level overload, which deletes any existing
            ' local file and maps the download error codes.
            If Me.DownFile(nfsServer, CShort(nfsPort), nfsWinUser, nfsWinUserPwd, phyPath, localFolder, localFileName) = False Then
                Return False
            End If

            RaiseEvent FileDownloaded(repositoryId, localFolder & "\" & localFileName)
            Return True

        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oE As Exception
            Me.m_err.SetError(kCesErrNfsWrapperFnDownFile, oE.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Does not reset m_err, so when called directly an earlier error stays visible unless this
    ''' call records a new one.
    ''' </summary>
    Public Function DownFile(ByVal server As String, ByVal port As Short, ByVal winUser As String, ByVal winUserPwd As String, ByVal phyPath As String, ByVal localFolder As String, ByVal localFileName As String) As Boolean
        Try
            Me.NfsCmdLogin()
            Try

                ' Any existing local file is removed before downloading. Read-only is cleared
                ' first because FileInfo.Delete fails on read-only files. Any failure here returns
                ' False before the download starts.
                Dim [oF] As New IO.FileInfo(localFolder & "\" & localFileName)
                If [oF].Exists = True Then
                    [oF].IsReadOnly = False
                    [oF].Delete()
                End If
                [oF] = Nothing
            Catch oSecurityException As Security.SecurityException
                Me.m_err.SetError(oSecurityException, -1)
                Return False
            Catch oE As Exception
                Me.m_err.SetError(kCesErrNfsWrapperFnDownFile, oE.Message, "")
                Return False
            End Try


            ' If Download fails but ErrNumber is 0, the method returns False without recording an
            ' error.
            If Me.m_oNfsCmd.Download(server, port, winUser, winUserPwd, phyPath, localFolder, localFileName, False) = False Then
                If Me.m_oNfsCmd.ErrNumber <> 0 Then
                    ' Codes 10060 and 10061 become kCesErrNfsWrapperServerPort with a message
                    ' naming the server and port. Code 10035 becomes kCesErrNfsWrapperDownLoad
                    ' with the not-found message. Any other code is passed on unchanged.
                    If (Me.m_oNfsCmd.ErrNumber = 10061) Or (Me.m_oNfsCmd.ErrNumber = 10060) Then
                        Me.m_err.CheckExecIsOk(kCesErrNfsWrapperServerPort, ResourceExternal.LoadResString("R0", "[" & server & "]上面的服务未启动或端口号[" & port & "]未开放。"), Me.ToString)
                    ElseIf Me.m_oNfsCmd.ErrNumber = 10035 Then
                        Me.m_err.CheckExecIsOk(kCesErrNfsWrapperDownLoad, ResourceExternal.LoadResString("R0", "文档或目录不存在。"), Me.ToString)
                    Else
                        Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString)
                    End If
                End If
                Return False

            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oE As Exception
            Me.m_err.SetError(kCesErrNfsWrapperFnDownFile, oE.Message, "")
        End Try
        Return False


    End Function

    ''' <summary>
    ''' Source and destination are both resolved in the same repository, so the copy happens on that
    ''' repository's server.
    ''' </summary>
    Public Function CopyFileTo(ByVal repositoryId As Integer, ByVal fromPath As String, ByVal copyToPath As String) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            Dim nfsServer As String = ""
            Dim nfsPort As Integer = 0
            Dim fromPhyPath As String = ""
            Dim nfsWinUser As String = ""
            Dim nfsWinUserPwd As String = ""
            If Me.GetRepositoryPhyInfo(repositoryId, fromPath, nfsServer, nfsPort, nfsWinUser, nfsWinUserPwd, fromPhyPath) = False Then
                Return False
            End If
            Dim copyToPhyPath As String = ""
            If Me.GetRepositoryPhyInfo(repositoryId, copyToPath, nfsServer, nfsPort, nfsWinUser, nfsWinUserPwd, copyToPhyPath) = False Then
                Return False
            End If
            If Me.m_oNfsCmd.Copy(nfsServer, CShort(nfsPort), nfsWinUser, nfsWinUserPwd, fromPhyPath, copyToPhyPath) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oE As Exception
            Me.m_err.SetError(kCesErrNfsWrapperFnCopyFileTo, oE.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resolves the path as the other repository methods do, then deletes that single physical
    ''' file.
    ''' </summary>
    Public Function DeleteFile(ByVal repositoryId As Integer, ByVal relativePath As String) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            Dim nfsServer As String = ""
            Dim nfsPort As Integer = 0
            Dim phyPath As String = ""
            Dim nfsWinUser As String = ""
            Dim nfsWinUserPwd As String = ""
            If Me.GetRepositoryPhyInfo(repositoryId, relativePath, nfsServer, nfsPort, nfsWinUser, nfsWinUserPwd, phyPath) = False Then
                Return False
            End If
            If Me.m_oNfsCmd.DelFile(nfsServer, CShort(nfsPort), nfsWinUser, nfsWinUserPwd, phyPath) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oE As Exception
            Me.m_err.SetError(kCesErrNfsWrapperFnDeleteFile, oE.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Only relativePath is resolved through the repository. newPhyPath is passed to RenameFolder
    ''' as given, without being joined to the repository path.
    ''' </summary>
    Public Function RenameFolder(ByVal repositoryId As Integer, ByVal relativePath As String, ByVal newPhyPath As String) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            Dim nfsServer As String = ""
            Dim nfsPort As Integer = 0
            Dim phyPath As String = ""
            Dim nfsWinUser As String = ""
            Dim nfsWinUserPwd As String = ""
            If Me.GetRepositoryPhyInfo(repositoryId, relativePath, nfsServer, nfsPort, nfsWinUser, nfsWinUserPwd, phyPath) = False Then
                Return False
            End If
            If Me.m_oNfsCmd.RenameFolder(nfsServer, CShort(nfsPort), nfsWinUser, nfsWinUserPwd, phyPath, newPhyPath) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString)
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oE As Exception
            Me.m_err.SetError(kCesErrNfsWrapperFnRenameFolder, oE.Message, "")
        End Try
        Return False



    End Function

    ''' <summary>
    ''' Success is judged by the command object's ErrNumber, not by a return flag. nfsSpaceInfo
    ''' receives ListDisk's result even when an error follows. The Short port is widened to Integer
    ''' for this call.
    ''' </summary>
    Public Function getSpace(ByVal nfsServer As String, ByVal nfsPort As Short, ByVal nfsWinUser As String, ByVal nfsWinUserPwd As String, ByRef nfsSpaceInfo As String) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            nfsSpaceInfo = Me.m_oNfsCmd.ListDisk(nfsServer, CInt(nfsPort), nfsWinUser, nfsWinUserPwd)
            If Me.m_oNfsCmd.ErrNumber <> 0 Then
                Me.m_err.SetError(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, "")
                Return False
            Else
                Return True
            End If
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch ex As Exception
            Me.m_err.SetError(20208, ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' With withHis, the whole repository folder is copied. Without it, only its "trunk" subfolder
    ''' is copied. The copy runs on the repository's own server.
    ''' </summary>
    Public Function backRepository(ByVal RepositoryId As Integer, ByVal BackUpPath As String, Optional ByVal withHis As Boolean = False) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            Dim objRepository As DmRepository = Me.GetRepository(RepositoryId)
            If objRepository Is Nothing Then Return False
            If withHis Then
                If Me.m_oNfsCmd.CopyFolder(objRepository.server, CShort(objRepository.port), objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath, BackUpPath) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
            ElseIf Me.m_oNfsCmd.CopyFolder(objRepository.server, CShort(objRepository.port), objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath & "\" & "trunk", BackUpPath) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oe As Exception
            Me.m_err.SetError(20208, oe.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' With withHis, "trunk", "history" and "baseline" are copied in that order into the same
    ''' BackUpPath. The method stops at the first failure, and earlier copies remain.
    ''' </summary>
    Public Function copyOnRepository(ByVal RepositoryId As Integer, ByVal BackUpPath As String, Optional ByVal withHis As Boolean = False) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            Dim objRepository As DmRepository = Me.GetRepository(RepositoryId)
            If objRepository Is Nothing Then Return False
            If withHis Then
                If Me.m_oNfsCmd.CopyFolder(objRepository.server, CShort(objRepository.port), objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath & "\" & "trunk", BackUpPath) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
                If Me.m_oNfsCmd.CopyFolder(objRepository.server, CShort(objRepository.port), objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath & "\" & "history", BackUpPath) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
                If Me.m_oNfsCmd.CopyFolder(objRepository.server, CShort(objRepository.port), objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath & "\" & "baseline", BackUpPath) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
            ElseIf Me.m_oNfsCmd.CopyFolder(objRepository.server, CShort(objRepository.port), objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath & "\" & "trunk", BackUpPath) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oe As Exception
            Me.m_err.SetError(20208, oe.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uses DownloadFolder for the same subfolders in the same order, each into BackUpPath. One
    ''' totalbyte variable is passed to every call. The repository's port is passed without CShort.
    ''' </summary>
    Public Function copyToRepository(ByVal RepositoryId As Integer, ByVal BackUpPath As String, Optional ByVal withHis As Boolean = False) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            Dim objRepository As DmRepository = Me.GetRepository(RepositoryId)
            If objRepository Is Nothing Then Return False
            Dim totalbyte As Integer
            If withHis Then
                If Me.m_oNfsCmd.DownloadFolder(objRepository.server, objRepository.port, objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath & "\" & "trunk", BackUpPath, True, 0, totalbyte) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
                If Me.m_oNfsCmd.DownloadFolder(objRepository.server, objRepository.port, objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath & "\" & "history", BackUpPath, True, 0, totalbyte) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
                If Me.m_oNfsCmd.DownloadFolder(objRepository.server, objRepository.port, objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath & "\" & "baseline", BackUpPath, True, 0, totalbyte) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
            ElseIf Me.m_oNfsCmd.DownloadFolder(objRepository.server, objRepository.port, objRepository.WinUser, objRepository.WinUserPwd, objRepository.phyPath & "\" & "trunk", BackUpPath, True, 0, totalbyte) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oe As Exception
            Me.m_err.SetError(20208, oe.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uploads to the server, port and Windows user given by the caller, not to the repository's
    ''' own server. Only phyPath comes from the repository. It stops at the first failed subfolder.
    ''' </summary>
    Public Function UploadRepository(ByVal RepositoryId As Integer, ByVal server As String, ByVal port As Short, ByVal winUser As String, ByVal winUserPwd As String, ByVal BackUpPath As String, Optional ByVal withHis As Boolean = False) As Boolean
        Try
            Me.m_err.Reset()
            Me.NfsCmdLogin()
            Dim objRepository As DmRepository = Me.GetRepository(RepositoryId)
            If objRepository Is Nothing Then Return False
            Dim totalbyte As Integer
            If withHis Then
                If Me.m_oNfsCmd.UploadFolder(server, port, winUser, winUserPwd, objRepository.phyPath & "\" & "trunk", BackUpPath, True, 0, totalbyte) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
                If Me.m_oNfsCmd.UploadFolder(server, port, winUser, winUserPwd, objRepository.phyPath & "\" & "history", BackUpPath, True, 0, totalbyte) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
                If Me.m_oNfsCmd.UploadFolder(server, port, winUser, winUserPwd, objRepository.phyPath & "\" & "baseline", BackUpPath, True, 0, totalbyte) = False Then
                    Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                    Return False
                End If
            ElseIf Me.m_oNfsCmd.UploadFolder(server, port, winUser, winUserPwd, objRepository.phyPath & "\" & "trunk", BackUpPath, True, 0, totalbyte) = False Then
                Me.m_err.CheckExecIsOk(Me.m_oNfsCmd.ErrNumber, Me.m_oNfsCmd.ErrDesc, Me.ToString())
                Return False
            End If
            Return True
        Catch oE As COMException
            Me.m_err.SetError(oE)
        Catch oe As Exception
            Me.m_err.SetError(20208, oe.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The repository is looked up before the '..' check, so a missing repository is reported even
    ''' when the path is also rejected. The ByRef outputs are filled only on success.
    ''' </summary>
    Private Function GetRepositoryPhyInfo(ByVal repositoryId As Integer, ByVal relativePath As String, ByRef nfsServer As String, ByRef nfsPort As Integer, ByRef nfsWinUser As String, ByRef nfsWinUserPwd As String, ByRef phyPath As String) As Boolean
        Dim oRepository As DmRepository = Me.GetRepository(repositoryId)
        If oRepository Is Nothing Then

            ' An error already recorded by GetRepository is kept. Otherwise, a generic -1 error is
            ' recorded with the repository id formatted into the message.
            If Me.m_err.HasError = False Then
                Me.m_err.SetError(-1, Me.m_err.GetErrMsg(ResourceExternal.LoadResString("R1043"), CStr(repositoryId)), "")
            End If

            Return False
        End If
        If Me.HasParentSegment(relativePath) Then
            Me.m_err.SetError(20210, ResourceExternal.LoadResString("R0", "文档或目录不存在。"), "")
            Return False
        End If
        nfsServer = oRepository.server
        nfsPort = oRepository.port
        nfsWinUser = oRepository.WinUser
        nfsWinUserPwd = oRepository.WinUserPwd
        phyPath = Me.GetPhyPath(oRepository.phyPath, relativePath)
        Return True
    End Function

    ''' <summary>
    ''' Splits on both "\" and "/" and trims only trailing spaces. For example, "a\.. \b" returns
    ''' True, while "a\..b" and "a/ .." return False. Null or empty input returns False.
    ''' </summary>
    Private Function HasParentSegment(ByVal relativePath As String) As Boolean
        If String.IsNullOrEmpty(relativePath) Then
            Return False
        End If
        For Each segment As String In relativePath.Split(New Char() {"\"c, "/"c})
            If segment.TrimEnd(" "c) = ".." Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Empty relativePath returns repositoryPath unchanged. Otherwise exactly one separator is kept
    ''' at the join. For example, "D:\r" + "a" gives "D:\r\a", "D:\r\" + "\a" gives "D:\r\a", and
    ''' "D:\r\" + "a" gives "D:\r\a".
    ''' </summary>
    Private Function GetPhyPath(ByVal repositoryPath As String, ByVal relativePath As String) As String
        Dim descFullPath As String = repositoryPath
        If (String.IsNullOrEmpty(relativePath) = False) Then
            If (((descFullPath(descFullPath.Length - 1) <> "\") AndAlso (relativePath(0) <> "\"))) Then
                descFullPath = (descFullPath & "\")
            ElseIf ((descFullPath(descFullPath.Length - 1) = "\") AndAlso (relativePath(0) = "\")) Then
                descFullPath = descFullPath.Substring(0, (descFullPath.Length - 1))
            End If
            descFullPath = (descFullPath & relativePath)
        End If
        Return descFullPath
    End Function

    ''' <summary>
    ''' Builds a DmRepository from the current connection state. On failure it sends the object to
    ''' CheckExecIsOk and returns Nothing, and GetRepositoryPhyInfo then checks HasError to decide
    ''' whether to add its own message.
    ''' </summary>
    Private Function GetRepository(ByVal repositoryId As Integer) As DmRepository
        Dim repository As DmRepository = New DmRepository(Me.m_oConnState, "")
        If repository.GetOne(repositoryId) = False Then
            Me.m_err.CheckExecIsOk(repository)
            Return Nothing
        End If
        Return repository
    End Function

    Private DBPub As New DBPub

End Class
