' Handles the web side of a user session against the ES server components: logging in, setting up
' the connection state kept in the ASP.NET session, and tearing that state down on logout. The
' session entry named by cstSessionName_esP holds the connInfo that later calls read. The
' cstSessionName_esBookHash entry holds a Hashtable of BookData keyed by each book's kk. Login
' runs first and hands off to AfterLogin, which stores the connection; books are saved with
' SaveBookToSession and released through checkInAtLeave or logout, both of which go through
' checkInBook. The remaining shared functions wrap cESM and repository calls for work items, case
' deletion, undo and dropdown lists, and report failures through ByRef error number and
' description.
Imports CLDBCommon
Imports ESBaseConst
Imports ESCal
Imports ESCal3
Imports ESCore3
Imports ESWeb10.ESWeb10
Imports ESWeb10.Resources
Imports System.Configuration.ConfigurationManager
Imports System.Resources
Imports System.Web
Imports System.Web.UI
Imports ES.Web.Util

Namespace ESWeb10.ESWeb10
Partial Public Class EsWebCore
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Registry subkey under HKEY_LOCAL_MACHINE that GetReg reads its values from.
    ''' </summary>
    Public Const cstRegKey As String = "SOFTWARE\Cynoren\ES2016"
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Reads a named value from the cstRegKey subkey, which it opens read-only under LocalMachine.
    ''' Returns "" when any exception occurs; when the subkey does not exist, the initial "" is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function GetReg(ByVal name As String) As String
        Dim regValue As String = ""
        Try
            Dim regKey As Microsoft.Win32.RegistryKey = _
                Microsoft.Win32.Registry.LocalMachine.OpenSubKey(cstRegKey, False)
            If Not regKey Is Nothing Then
                ' The key is closed right after the one read, so each call opens and releases its
                ' own handle.
                regValue = CStr(regKey.GetValue(name))
                regKey.Close()
            End If
            regKey = Nothing
        Catch ex As Exception
            regValue = ""
        End Try
        Return regValue
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Logs in through ESUserConnRepo.GetInitConn, fills thisConn from the returned connection
    ''' state, then calls AfterLogin to finish setup and store thisConn in the session. Returns
    ''' False with errDesc set either when GetInitConn reports failure or when a later step throws.
    ''' loginErrResult receives the server's login error result only after GetInitConn succeeds.
    ''' </summary>
    Public Shared Function Login(ByRef thisConn As connInfo, ByVal session As System.Web.SessionState.HttpSessionState, _
                                    ByVal httpServer As HttpServerUtility, _
                                    ByRef errDesc As String, _
                                    ByVal loginName As String, _
                                    ByVal pwd As String, _
                                    ByVal loginType As CESEnum_LoginType, _
                                    Optional ByVal esServerName As String = "", _
                                    Optional ByVal db As String = "", _
                                    Optional ByVal verCode As String = "", _
                                    Optional ByRef loginErrResult As CESEnum_LoginErrResult = CESEnum_LoginErrResult.eLET_NoErr) As Boolean

        Dim thisRm As ResourceManager = res.ResourceManager
        Try
            Dim RepoUser As ESCal.ESUserConnRepo = New ESUserConnRepo
            Dim ApplyConnInfo As ESCal3.CESTypeConnApplyInfo = New ESCal3.CESTypeConnApplyInfo()
            Dim GetConnRet As ESCal3.CESTypeConnRet = New ESCal3.CESTypeConnRet()
            ' Identifies this client to the server as the web application.
            Dim appNo As CESEnum_AppNo = CESEnum_AppNo.eAPP_WEB
            Dim csState As ESCal3.CESTypeConnState


            ApplyConnInfo.AppNo = appNo 'Web端
            ApplyConnInfo.changePwd = False
            ApplyConnInfo.db = db
            ApplyConnInfo.errTimes = 0
            ApplyConnInfo.hostname = ""
            ApplyConnInfo.ipAddr = ""
            ApplyConnInfo.loginAddtional = ""
            ApplyConnInfo.loginName = loginName
            ApplyConnInfo.loginType = loginType
            ApplyConnInfo.mustUpgrade = False
            ApplyConnInfo.newPwd = ""
            ApplyConnInfo.noAuthFromCmd = False
            ApplyConnInfo.openId = ""
            ' The port comes from the "port" setting, with "3344" as the default. A value that
            ' CInt cannot convert throws and lands in the Catch, so the login fails with that
            ' exception's message.
            ApplyConnInfo.port = CInt(WebPubFunc.GetSettings("port", "3344"))
            ApplyConnInfo.pwd = pwd
            ApplyConnInfo.server = esServerName

            ApplyConnInfo.uidMatchedByFp = 0
            ApplyConnInfo.userVerifyLevel = 0
            ApplyConnInfo.verCode = verCode

            '登录
            If Not RepoUser.GetInitConn(ApplyConnInfo, GetConnRet, csState) Then
                ' The error text is the S00077 resource string followed by the repository's own
                ' description.
                errDesc = thisRm.GetString("S00077") & _
                    RepoUser.ErrDescription
                Return False
            End If
            ' The flag is set before csState is copied into thisConn, so the state stored on the
            ' connection carries it.
            csState.isWeb = True
            loginErrResult = GetConnRet.loginErrResult
            thisConn.loginAppName = db
            ' loginType is stored as eUID regardless of the loginType that was passed in.
            thisConn.loginType = CESEnum_LoginType.eUID
            thisConn.m_stateForEsCore3 = csState
            ' clnVersion must be set before AfterLogin runs, because AfterLogin passes it to the
            ' s4 license check.
            thisConn.clnVersion = csState.clientInfo.version

            '保存数据库连接
            Call AfterLogin(thisConn, True, session, _
                httpServer.MapPath("~/autoload") & "\", True)
        Catch ex As Exception
            ' Cleanup runs only when a session id was already assigned. In that case logout checks
            ' in the books and terminates that server session before the ASP.NET session is
            ' cleared.
            If thisConn.m_stateForEsCore3.loginInfo.sesId <> "" Then
                logout(session)
                session.Clear()
            End If
            errDesc = ex.Message
            Return False
        End Try
        Return True
    End Function
#End If
    '登录成功后的初始化
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Completes login in this order: copies the login name, loads the user's role flags, runs the
    ''' s4 license check that fills feature and un, reads the database and home settings, and opens
    ''' the local database under path. It then optionally logs the login, loads the user options,
    ''' and finally stores thisConn in the session. Failures are raised as exceptions through
    ''' Err.Raise, so callers such as Login must catch them.
    ''' </summary>
    Public Shared Sub AfterLogin(ByRef thisConn As connInfo, ByVal addLog As Boolean, _
        ByVal session As System.Web.SessionState.HttpSessionState, Optional ByVal path As String = "", Optional ByVal getLoginOtherInfo As Boolean = True)

        thisConn.UserLoginName = thisConn.m_stateForEsCore3.loginInfo.userLogin
        thisConn.connCount = 1
        thisConn.addLogOnLogout = addLog

        Dim repoUser As ESCal.ESUserRepo = New ESUserRepo
        ' repoUser stays connected, serving both GetOne here and GetOption near the end of the
        ' method.
        repoUser.Connect(thisConn.m_stateForEsCore3, "", "")
        '获得用户信息
        If getLoginOtherInfo Then
            Dim oUser As ESUser = repoUser.GetOne(thisConn.m_stateForEsCore3.loginInfo.userId, Nothing, True, False, True, False, Nothing)
            ' A missing user aborts setup with the repository's error number and description.
            If oUser Is Nothing Then
                Err.Raise(repoUser.ErrNumber, , repoUser.ErrDescription)
            End If
            ' The role flags are copied into loginInfo so later permission checks, such as the
            ' admin test in Undo, can read them from the connection state.
            thisConn.m_stateForEsCore3.loginInfo.isAdmin = oUser.IsAdministrator
            thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin = oUser.IsDeptAdmin
            thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin = oUser.IsProcAdmin
            thisConn.m_stateForEsCore3.loginInfo.isAuthAdmin = oUser.IsAuthAdmin
            thisConn.m_stateForEsCore3.loginInfo.isDesigner = oUser.IsDesigner
            thisConn.m_stateForEsCore3.loginInfo.chargeDeptId = oUser.ChargeDeptIds
            Dim tmpLic As CoESOakLib.cESOakReg = New CoESOakLib.cESOakReg
            With thisConn.m_stateForEsCore3
                ' s4 receives the server, port, db, token and session id, and returns feature and
                ' un through thisConn. A False return raises the component's error.
                If Not tmpLic.s4(.server, .port, .db, .token, .isLocal, -1, .loginInfo.sesId, thisConn.clnVersion, thisConn.feature, thisConn.un) Then
                    Err.Raise(tmpLic.errNumber, , tmpLic.errDescription)
                End If
            End With
            thisConn.m_stateForEsCore3.loginInfo.feature = thisConn.feature
            ' A feature value of zero or less stops login with error -403. thisConn is put in the
            ' session first, so the session holds the connection even though the raise aborts the
            ' rest of the method.
            If thisConn.feature <= 0 Then
                session(cstSessionName_esP) = thisConn
                Err.Raise(-403, , res.S00023 & ",需要更新ESWEB库")
            End If

        End If
        ' The SQL Server version is looked up only for MSSQL connections.
        If thisConn.m_stateForEsCore3.dbmsType = EnumDBMS.MSSQL Then
            thisConn.m_stateForEsCore3.dbMajorVersion = DBHelper.GetSqlServerVer(thisConn.m_stateForEsCore3)
        End If

        '是否可以造流程
        Dim oHome As ESHome = New ESHome
        Dim repoHome As ESCal.ESHomeRepo = New ESHomeRepo
        repoHome.Connect(thisConn.m_stateForEsCore3, "", "")
        ' The home settings supply the accounting day kept on thisConn.
        oHome = repoHome.GetOne(True)

        thisConn.AcctDay = oHome.AcctDay
        ' HasWorkFlow is set to True unconditionally.
        thisConn.HasWorkFlow = True
        oHome = Nothing
        ' Drops one trailing backslash. Login passes MapPath("~/autoload") & "\", so a value such
        ' as "D:\site\autoload\" becomes "D:\site\autoload". A path with no trailing backslash,
        ' including the empty default, is kept as it is.
        thisConn.m_stateForEsCore3.loginInfo.workDir = _
            IIf(path.EndsWith("\"), path.Substring(0, path.Length - 1), path)

        ' The local database is created from the original path, trailing backslash included.
        Call localDB.NewDB(thisConn, path, False)
        '写日志
        If addLog Then ESVbPub2.AddLog(thisConn, res.S00290 & cstTab & res.S00020, res.S00020)
        ' User options, and with them DftRtId, are loaded only for a nonzero user id.
        If thisConn.m_stateForEsCore3.loginInfo.userId <> 0 Then
            thisConn.userOption = repoUser.GetOption(thisConn.m_stateForEsCore3.loginInfo.userId)
            thisConn.DftRtId = thisConn.userOption.DftRtId
        End If
        ' Storing the connection is the last step. If an earlier step raises (apart from the
        ' feature check), the session keeps whatever it held before.
        session(cstSessionName_esP) = thisConn
    End Sub
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Ends the web session. It checks in each book in the book hash and terminates the server
    ''' session, then removes the connection, book hash, BO list, BO hash and message entries from
    ''' the session. Returns at once when no connection is stored or its session id is Nothing; in
    ''' the second case the connection entry is left in place.
    ''' </summary>
    Public Shared Sub logout(ByVal session As System.Web.SessionState.HttpSessionState)
        If session(cstSessionName_esP) Is Nothing Then Exit Sub
        Try
            Dim thisConn As connInfo = CType(session(cstSessionName_esP), connInfo)

            If thisConn.m_stateForEsCore3.loginInfo.sesId Is Nothing Then Exit Sub
            If Not session(cstSessionName_esBookHash) Is Nothing Then
                Dim hBookDatas As Hashtable = CType(session(cstSessionName_esBookHash), Hashtable)
                If hBookDatas.Count > 0 Then
                    Dim e As IEnumerator = hBookDatas.GetEnumerator()
                    Dim bookData As BookData
                    While e.MoveNext
                        ' checkInBook is called with removeBookFromSession True, so each book's
                        ' field locks are also cleared in the local database.
                        bookData = CType(e.Current.Value, BookData)
                        '签入在线的BaseBook
                        Call checkInBook(thisConn, bookData.thisBook, True)
                    End While
                End If
                session(cstSessionName_esBookHash) = Nothing
            End If
            ' Runs after the books are checked in, because check-in needs the server connection
            ' and local database that TerminateSession closes.
            Call TerminateSession(thisConn)
            If Not session(cstSessionName_esBoList) Is Nothing Then
                session(cstSessionName_esBoList) = Nothing
            End If
            If Not session(cstSessionName_esBoHash) Is Nothing Then
                session(cstSessionName_esBoHash) = Nothing
            End If
            If Not session(cstSessionName_esEmsgDesc) Is Nothing Then
                session(cstSessionName_esEmsgDesc) = Nothing
            End If

        Catch ex As Exception

        End Try
        ' Any exception in the cleanup above is ignored, and the connection entry is still removed
        ' here.
        session(cstSessionName_esP) = Nothing
    End Sub
#End If

    '签入操作：1)上次登记了checkout的，要自动checkin 2)清除该pp的当前状态
    ''' <summary>
    ''' 签入
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Releases a book in two stages. First, for a writable book with a work item or record id, it
    ''' checks the work in through cESM and frees ordered auto ids for this session; any failure in
    ''' this stage is ignored. Then, when removeBookFromSession is True, it clears the field locks
    ''' held under this book's kk on its tables, in one local transaction that rolls back on any
    ''' error.
    ''' </summary>
    Public Shared Sub checkInBook(ByRef thisConn As connInfo, ByRef thisBook As BookProp, Optional ByVal removeBookFromSession As Boolean = True)

        '如果 thisBook 有checkout的工作记录，自动checkin
        Try
            Dim wiId As String = "", rcId As String = ""
            ' Read-only books keep both ids empty and so skip the check-in stage.
            If Not thisBook.IsReadOnly Then
                wiId = thisBook.WiId
                rcId = thisBook.RcId
                ' Nothing ids are turned into "" so the Length test below does not fail.
                If wiId Is Nothing Then wiId = ""
                If rcId Is Nothing Then rcId = ""
            End If
            ' Either id alone is enough to start the check-in.
            If wiId.Length > 0 Or rcId.Length > 0 Then
                Dim thisWi As cESM = New cESM
                thisWi.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
                If Not thisWi.CheckIn(rcId, wiId, False, True) Then
                    Err.Raise(thisWi.ErrNumber, , thisWi.ErrDescription)
                End If
                Dim repStdIds As ESStdAutoIdRepo = New ESStdAutoIdRepo
                repStdIds.Connect(thisConn.m_stateForEsCore3, "", "")
                ' Ordered ids are freed only after CheckIn succeeds; a failed CheckIn raises and
                ' skips this call.
                repStdIds.FreeOrdered(rcId, wiId, thisConn.m_stateForEsCore3.loginInfo.sesId, Nothing)
            End If
        Catch exerr2 As Exception
            '不处理
        End Try
        '清除该pp的当前状态
        If Not removeBookFromSession Then Exit Sub
        Try
            thisConn.localDba.BeginTrans()
            Dim sSql As String = ""
            Dim oTables As ESRtTables = New ESRtTables
            Dim repTab As ESRtTableRepo = New ESRtTableRepo
            ' Lists the book's tables from the local database by RtId.
            oTables = repTab.GetAll_Local(thisBook.RtId, thisConn.localDba)
            Dim c As Integer = oTables.Count
            Dim t As Integer
            For t = 0 To c - 1
                ' Quote-style tables hold three locks, named with the suffixes T1, T2 and T3. For
                ' example, table 5 of quote style and table 7 of another style give
                ' ",5T1,5T2,5T3,7".
                If oTables.Item(t).Style = CESEnum_TabStyle.eTS_Quote Then
                    sSql &= "," & oTables.Item(t).Id & "T1"
                    sSql &= "," & oTables.Item(t).Id & "T2"
                    sSql &= "," & oTables.Item(t).Id & "T3"
                Else
                    sSql &= "," & oTables.Item(t).Id
                End If
            Next
            Call ClearFieldLocks(sSql, thisBook.kk, thisConn.localDba)
            ' All the lock updates commit together, and any exception rolls them all back.
            thisConn.localDba.CommitTrans()
        Catch localex As Exception
            thisConn.localDba.RollbackTrans()
        End Try
    End Sub
#End If

    ''' <summary>
    ''' Clears field locks in the RtTables table of the given accessor. Each comma-separated entry
    ''' of lockNames produces one UPDATE that empties FieldLock and FieldLockDate where FieldLock
    ''' equals that entry and Kk equals kk. Single quotes in kk are doubled for the SQL literal. An
    ''' empty lockNames does nothing, and the caller supplies the transaction.
    ''' </summary>
    Private Shared Sub ClearFieldLocks(ByVal lockNames As String, ByVal kk As String, ByRef dba As IDBAccessor)
        If Len(lockNames) = 0 Then Exit Sub
        Dim names() As String = Split(lockNames, ",")
        Dim i As Integer
        Dim sSql As String
        For i = 0 To UBound(names)
            sSql = "update RtTables set FieldLock='',FieldLockDate=null where FieldLock='" & names(i) & "' and Kk='" & Replace(kk, "'", "''") & "'"
            dba.ExecSql(sSql, Nothing, Nothing, False, Nothing)
        Next
    End Sub

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Closes the server session for thisConn. It logs the logout when addLogOnLogout is set,
    ''' terminates the session id through cESM, removes the registered DB accessor and closes the
    ''' local database. Exceptions are ignored, and a garbage collection is forced afterwards.
    ''' </summary>
    Public Shared Sub TerminateSession(ByRef thisConn As connInfo)
        If thisConn.m_stateForEsCore3.loginInfo.sesId Is Nothing Then Exit Sub
        Try
            Dim thisWi As cESM = New cESM
            thisWi.Connect(thisConn.m_stateForEsCore3, "", "")
            If thisConn.addLogOnLogout Then ESVbPub2.AddLog(thisConn, res.S00290 & cstTab & res.S00211, res.S00210)
            Call thisWi.TerminateSession(thisConn.m_stateForEsCore3.loginInfo.sesId)
            Call DBHelper.RemoveDba(thisConn.m_stateForEsCore3)
            If Not thisConn.localDba Is Nothing Then
                thisConn.localDba.CloseConn()
                ' localDba is set to Nothing after closing, so a repeated call skips this step.
                thisConn.localDba = Nothing
            End If
        Catch ex As Exception
        End Try
        System.GC.Collect()
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Page overload that forwards to the session overload.
    ''' </summary>
    Public Shared Sub SaveBookToSession(ByRef page As Page, ByRef paraBaseBook As BaseBook)
        Call SaveBookToSession(page.Session, paraBaseBook)
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Snapshots the book into a new BookData through toSession, then stores it in the session's
    ''' book hash under the book's kk. A snapshot with the same kk is replaced. The hash is created
    ''' when the session has none and is then written back to the session.
    ''' </summary>
    Public Shared Sub SaveBookToSession(ByRef session As System.Web.SessionState.HttpSessionState, ByRef moBaseBook As BaseBook)
        Dim hBookData As Hashtable = CType(session(cstSessionName_esBookHash), Hashtable)

        Dim kk As String
        Dim nxtBookData As BookData = New BookData
        moBaseBook.toSession(nxtBookData)

        If hBookData Is Nothing Then
            hBookData = New Hashtable
        End If

        kk = moBaseBook.BookProp.kk
        If hBookData.ContainsKey(kk) Then
            hBookData.Item(kk) = nxtBookData
        Else
            hBookData.Add(kk, nxtBookData)
        End If

        If Not hBookData Is Nothing Then
            session(cstSessionName_esBookHash) = hBookData
        End If


    End Sub
#End If
    ''' <summary>
    ''' 根据stdId设置stdInfo
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Finds the field's standard entry: by id when stdType is eESStdId, otherwise by the key name
    ''' &amp; "$" &amp; stdType, where the enum is joined as its numeric value. For example, name
    ''' "Dept" with a type whose value is 2 looks up "Dept$2". Returns whatever the list returns and
    ''' leaves f unchanged.
    ''' </summary>
    Public Shared Function SetFldStdInfoOnDynamic(ByVal f As ESCal.ESRtField, ByVal stdNameOrId As String, ByVal stdType As CESEnum_StdType) As ESCal.ESRtFldStd
        Dim rtSt As ESCal.ESRtFldStd
        If stdType = CESEnum_StdType.eESStdId Then
            rtSt = f.FldStdList.ItemById(stdNameOrId)
        Else
            rtSt = f.FldStdList.Item(stdNameOrId & "$" & stdType)
        End If
        Return rtSt
    End Function
#End If
    ''' <summary>
    ''' 根据stdId设置stdInfo
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' For an xlField, finds the first entry of m_oFldStdList that matches, then copies its
    ''' settings onto f. The match is by StdId when stdType is eESStdId, otherwise by both StdName
    ''' and StdType. When no entry matches, or the match has StdId 0, f is left unchanged.
    ''' </summary>
    Public Shared Sub SetFldStdInfoOnDynamic(ByVal f As xlField, ByVal stdNameOrId As String, ByVal stdType As CESEnum_StdType)
        Dim rtSt As ESCal.ESRtFldStd
        Dim i As Integer
        If stdType = CESEnum_StdType.eESStdId Then
            For i = 0 To f.m_oFldStdList.Count - 1
                If f.m_oFldStdList.Item(i).StdId = stdNameOrId Then
                    rtSt = f.m_oFldStdList.Item(i)
                    ' Jumps out on the first match, so with duplicates the earliest entry wins.
                    GoTo KeepSt
                End If
            Next
        Else
            For i = 0 To f.m_oFldStdList.Count - 1
                If f.m_oFldStdList.Item(i).StdName = stdNameOrId AndAlso f.m_oFldStdList.Item(i).StdType = stdType Then
                    rtSt = f.m_oFldStdList.Item(i)
                    GoTo KeepSt
                End If
            Next
        End If
KeepSt:
        If rtSt Is Nothing OrElse rtSt.StdId = 0 Then Exit Sub
        With rtSt
            f.StdType = .StdType
            f.stdName = .StdName
            f.StdFilter = .StdFilter
            f.StdFilterSpec = .StdFilterSpec
            ' StdMia is stored on the field as the integer 1 or 0 rather than as a Boolean.
            f.StdMia = IIf(.StdMia, 1, 0)
            f.TreeSeparateFill = .TreeSeparateFill
            f.multiSelList = .MultiSel
            f.ListFill = .ListFill
        End With
    End Sub
#End If
    ''' <summary>
    ''' 签入所有更新过程中解决的表单
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Page overload that forwards to the session overload with the same options.
    ''' </summary>
    Public Shared Sub checkInAtLeave(ByVal page As Page, ByVal bookKey As String, Optional ByVal removeBookDataFromSession As Boolean = True, Optional ByVal isLastKK As Boolean = False)
        checkInAtLeave(page.Session, bookKey, removeBookDataFromSession, isLastKK)
    End Sub
#End If

    ''' <summary>
    ''' 签入所有更新过程中解决的表单
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Checks in the book stored under bookKey in the session's book hash. When
    ''' removeBookDataFromSession is True, it also clears the book's field locks and removes it from
    ''' the hash. Does nothing when there is no connection, no hash, an empty hash or no entry for
    ''' bookKey.
    ''' </summary>
    Public Shared Sub checkInAtLeave(ByVal session As System.Web.SessionState.HttpSessionState, ByVal bookKey As String, Optional ByVal removeBookDataFromSession As Boolean = True, Optional ByVal isLastKK As Boolean = False)
        '1.有连接
        If session(cstSessionName_esP) Is Nothing Then Exit Sub
        '2.有解决的book数据
        If session(cstSessionName_esBookHash) Is Nothing Then Exit Sub
        Dim hBookDatas As Hashtable = CType(session(cstSessionName_esBookHash), Hashtable)

        If hBookDatas.Count = 0 Then Exit Sub

        If Not hBookDatas.ContainsKey(bookKey) Then Exit Sub
        '取得连接信息
        Dim thisConn As connInfo = CType(session(cstSessionName_esP), connInfo)
        '取得book数据
        Dim bookData As BookData = CType(hBookDatas.Item(bookKey), BookData)

        '签入在线的BaseBook
        Call checkInBook(thisConn, bookData.thisBook, removeBookDataFromSession)
        ' The same flag controls both the lock clearing inside checkInBook and the removal from
        ' the hash.
        If removeBookDataFromSession Then
            Call DoRemoveBookDataFromSession(session, hBookDatas, bookKey)
        End If

    End Sub
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Page overload that forwards to the session overload.
    ''' </summary>
    Public Shared Sub DoRemoveBookDataFromSession(ByVal page As Page, ByRef hBookDatas As Hashtable, ByVal bookKey As String)
        DoRemoveBookDataFromSession(page.Session, hBookDatas, bookKey)
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Removes bookKey from the given hash. The hash is written back to the session only while it
    ''' still has entries.
    ''' </summary>
    Public Shared Sub DoRemoveBookDataFromSession(ByVal session As System.Web.SessionState.HttpSessionState, ByRef hBookDatas As Hashtable, ByVal bookKey As String)
        hBookDatas.Remove(bookKey)
        If hBookDatas.Count = 0 Then GoTo KeepHash
        session(cstSessionName_esBookHash) = hBookDatas
        Exit Sub
KeepHash:
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Completes a batch of work items: checks out all of rcIds and wiIds, then calls cESM.DealWis
    ''' with data. If dealing fails or anything throws, the items are checked back in and False is
    ''' returned with errNum and errDesc set.
    ''' </summary>
    Public Shared Function DealWis(ByVal thisConn As connInfo, ByVal wiIds As String, ByVal data As String, ByVal rtId As String, ByVal rcIds As String, ByRef errNum As Integer, ByRef errDesc As String) As Boolean
        Dim thisWis As cESM = New cESM
        Try
            thisWis.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            '签出所有工作项：MultiCheckOut
            If Not thisWis.CheckOut(rcIds, wiIds) Then
                errNum = thisWis.ErrNumber
                errDesc = thisWis.ErrDescription
                Return False
            End If
            '完成所有工作项：MultiDealWorkItem wiids="1^3", data="2^4"
            If Not thisWis.DealWis(rtId, wiIds, data, rcIds) Then
                ' Errors from DealWis are rebased against BASE, while a CheckOut failure above
                ' reports the component's number unchanged.
                errNum = thisWis.ErrNumber - BASE + 1
                errDesc = thisWis.ErrDescription
                thisWis.CheckIn(rcIds, wiIds)
                Return False
            End If
        Catch ex As Exception
            errNum = -1
            errDesc = ex.Message
            thisWis.CheckIn(rcIds, wiIds)
            ' Exit Function leaves the Boolean result at its default, False.
            Exit Function
        End Try
        Return True
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Sends a batch of work items back through cESM.BatchBackWorkItem, which also takes toWiIds as
    ''' an argument. The checkout, check-in on failure and error numbering follow the same steps as
    ''' DealWis.
    ''' </summary>
    Public Shared Function BackWis(ByVal thisConn As connInfo, ByVal wiIds As String, ByVal data As String, ByVal rtId As String, ByVal rcIds As String, ByRef errNum As Integer, ByRef errDesc As String) As Boolean
        Dim thisWis As cESM = New cESM
        Try
            thisWis.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            '签出所有工作项：MultiCheckOut
            If Not thisWis.CheckOut(rcIds, wiIds) Then
                errNum = thisWis.ErrNumber
                errDesc = thisWis.ErrDescription
                Return False
            End If
            Dim toWiIds As String
            toWiIds = ""
            If Not thisWis.BatchBackWorkItem(rtId, wiIds, data, rcIds, toWiIds) Then
                errNum = thisWis.ErrNumber - BASE + 1
                errDesc = thisWis.ErrDescription
                thisWis.CheckIn(rcIds, wiIds)
                Return False
            End If
        Catch ex As Exception
            errNum = -1
            errDesc = ex.Message
            thisWis.CheckIn(rcIds, wiIds)
            Exit Function
        End Try
        Return True
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Checks out the given records and work items in one call. There is no exception handling, so
    ''' errors from Connect or CheckOut reach the caller.
    ''' </summary>
    Public Shared Function BatchCheckout(ByVal thisConn As connInfo, ByRef rcIds As String, ByRef wiIds As String) As Boolean
        Dim thisWis As cESM = New cESM
        thisWis.Connect(thisConn.m_stateForEsCore3)
        Return thisWis.CheckOut(rcIds, wiIds)
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Checks in the given records and work items with the same CheckIn arguments that checkInBook
    ''' uses.
    ''' </summary>
    Public Shared Function BatchCheckIn(ByVal thisConn As connInfo, ByVal rcIds As String, ByVal wiIds As String) As Boolean
        Dim thisWis As cESM = New cESM
        thisWis.Connect(thisConn.m_stateForEsCore3, "", "")
        Return thisWis.CheckIn(rcIds, wiIds, False, True)
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Returns the first column of each row produced by executing dropdown standard stdId, in row
    ''' order. An empty result gives an empty list.
    ''' </summary>
    Public Shared Function GetDropdown(ByVal thisConn As connInfo, ByVal stdId As Integer) As ArrayList
        Dim values As ArrayList = New ArrayList
        Dim stddd As ESCal.ESStdDropdown = New ESCal.ESStdDropdown
        Dim repoStddd As ESCal.ESStdDropdownRepo = New ESStdDropdownRepo

        repoStddd.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        '选登的列表取第一个关键字段列
        stddd = repoStddd.GetOne(stdId)
        Dim rs As IESRecordset = New IESRecordset
        rs = repoStddd.Execute(stddd)
        While Not rs.eof
            values.Add(rs.fields(0))
            rs.MoveNext()
        End While
        Return values
    End Function
#End If

    ''' <summary>
    ''' 删除case
    ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Deletes case rcId after two checks from CheckState. The case must be reported as fromApplet,
    ''' otherwise error 817 is returned; it must not be InProcess, otherwise error 823 is returned
    ''' with a message built from remoteOid. CheckState and CaseDelete failures return their rebased
    ''' error numbers, and sDesc is filled by CheckState.
    ''' </summary>
    Public Shared Function DeleteCase(ByVal thisConn As connInfo, ByVal rcId As String, ByVal rtId As String, ByVal mRm As ResourceManager, _
                                      ByRef sDesc As String, ByRef errNum As Integer, ByRef errDesc As String) As Boolean
        ' The mRm argument is replaced with the project's own resource manager, so the messages
        ' come from res.
        mRm = res.ResourceManager

        Dim remoteOid As String = ""

        '检查状态
        Dim oCs As cRepCaseRepo = New cRepCaseRepo
        oCs.Connect(thisConn.m_stateForEsCore3)
        Dim InProcess As Boolean, CanDelete As Boolean, fromApplet As Boolean
        If Not oCs.CheckState(rcId, "", "", InProcess, remoteOid, sDesc, fromApplet, CanDelete) Then
            errNum = oCs.ErrNumber - BASE + 1
            errDesc = oCs.ErrDescription
            Return False
        End If
        '检查可否删除
        If Not fromApplet Then
            errNum = 817
            errDesc = mRm.GetString("S00817")
            Return False
        End If
        If InProcess Then
            errNum = 823
            ' Builds the message from the ES823 resource text and remoteOid.
            errDesc = PubWeb.rmFunc(mRm.GetString("ES823"), remoteOid)
            Return False
        End If

        '先删除
        Dim thisWis As cESM = New cESM
        thisWis.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        If Not thisWis.CaseDelete(rcId, rtId) Then
            errNum = thisWis.ErrNumber - BASE + 1
            errDesc = thisWis.ErrDescription
            Return False
        End If
        Return True
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Undoes work item wiId of case rcId. The single-argument CheckState must return True and
    ''' report no error; otherwise 817 or the rebased error is returned. For process administrators
    ''' and administrators, NextStepsHasCom is asked first and its answer is passed to cESM.Undo;
    ''' for other users that argument stays False.
    ''' </summary>
    Public Shared Function Undo(ByVal thisConn As connInfo, ByVal wiId As String, ByRef errNum As Integer, ByRef errDesc As String, ByVal rcId As String) As Boolean
        Dim thisWis As cESM = New cESM
        Dim thisRm As ResourceManager = res.ResourceManager
        Dim oCs As cRepCaseRepo = New cRepCaseRepo
        oCs.Connect(thisConn.m_stateForEsCore3)
        Dim myIsProcEnd As Boolean
        myIsProcEnd = oCs.CheckState(rcId)
        ' The error number is tested rather than the return value, because the return value here
        ' is the state checked below.
        If oCs.ErrNumber <> 0 Then
            errNum = oCs.ErrNumber - BASE + 1
            errDesc = oCs.ErrDescription
            Return False
        End If

        If Not myIsProcEnd Then
            errNum = 817
            errDesc = thisRm.GetString("S00817")
            Return False
        End If
        Dim LastStepHasCom As Boolean
        thisWis.Connect(thisConn.m_stateForEsCore3, "", "")
        If thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin Or thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
            LastStepHasCom = thisWis.NextStepsHasCom(wiId)
        End If
        If Not thisWis.Undo(wiId, Nothing, Nothing, LastStepHasCom) Then
            errNum = thisWis.ErrNumber - BASE + 1
            errDesc = thisWis.ErrDescription
            Return False
        End If
        Return True
    End Function
#End If

End Class
End Namespace
