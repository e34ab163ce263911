' Manages a web session's connection and the case and work-item operations made through it. Login
' builds a connection-apply record, obtains an initial connection state, then hands over to
' AfterLogin, which fills in the user's roles, feature level, account day, local database and
' options and stores the connInfo in the session under "conn". logout and TerminateSession reverse
' this: each book held in the session's "bookDatas" Hashtable is checked in, the server session is
' terminated and the local database is closed. Books are saved to and removed from "bookDatas"
' keyed by their kk value, and checkInAtLeave ties check-in to leaving a page. DealWis and BackWis
' check out the case and work items before acting, and check them back in when the action fails.
Imports System.Web.UI
Imports System.Web
Imports ESWeb10.ESWeb10
Imports CoESOakLib
Imports System.Web.SessionState
Imports ESCal8
Imports System.Resources
Imports ESWeb10.ESWeb10.WebPubFunc
Imports ESWeb10.Resources

Imports ESFA
Namespace ESWeb10.ESWeb10
    Partial Public Class EsWebCore
        ''' <summary>
        ''' Subkey of HKEY_LOCAL_MACHINE that GetReg reads.
        ''' </summary>
        Public Const cstRegKey As String = "SOFTWARE\Cynoren\ES2016"
        ''' <summary>The session key under which AfterLogin keeps the login's connInfo.</summary>
        Public Const m_csInfo_es3State As String = "conn"
        ''' <summary>
        ''' Reads one named value from the registry key above and returns it as a string. A missing
        ''' key gives "", and any exception while opening or reading is swallowed and also gives "".
        ''' </summary>
        Public Shared Function GetReg(ByVal name As String) As String
            Dim strValue As String = ""
            Try
                Dim key As Microsoft.Win32.RegistryKey
                ' Opened read-only because the second argument is False.
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(cstRegKey, False)
                If Not key Is Nothing Then
                    strValue = CStr(key.GetValue(name))
                    key.Close()
                End If
                key = Nothing
            Catch ex As Exception
                strValue = ""
            End Try
            GetReg = strValue
        End Function

        ''' <summary>
        ''' 登陆(目前只用于获得超级权限用，应该注明一下！！)
        ''' </summary>
        Public Shared Function Login(ByRef thisConn As connInfo, _
        ByVal session As System.Web.SessionState.HttpSessionState, _
        ByVal httpServer As System.Web.HttpServerUtility, _
        ByRef errDesc As String, _
        ByVal loginName As String, ByVal pwd As String, _
        ByVal loginType As CESEnum_LoginType, _
        Optional ByVal esServerName As String = "", _
        Optional ByVal db As String = "", _
        Optional ByVal verCode As String = "", _
        Optional ByRef loginErrResult As CESEnum_LoginErrResult = CESEnum_LoginErrResult.kLoginNoError _
        ) As Boolean

            ' Login only prepares the apply record and the initial state; everything else is done
            ' by AfterLogin. Any failure is reported through errDesc with a False result, not
            ' thrown to the caller.
            Dim cs As CESTypeConnState
            Dim rm As ResourceManager = Global.ESWeb10.Resources.res.ResourceManager

            Try

                Dim repo As New ESUserConnRepo
                Dim applyInfo As New CESTypeConnApplyInfo
                Dim cc As New CESTypeConnRet
                Dim unusedState As New CESTypeConnState

                ' Only the login name, password, login type, server, database, verification code
                ' and port vary between calls; every other apply field is reset to an empty or
                ' zero value.
                applyInfo.AppNo = CESEnum_AppNo.Web
                applyInfo.changePwd = False
                applyInfo.db = db
                applyInfo.errTimes = 0
                applyInfo.hostname = ""
                applyInfo.ipAddr = ""
                applyInfo.loginAddtional = ""
                applyInfo.loginName = loginName
                applyInfo.loginType = loginType
                applyInfo.mustUpgrade = False
                applyInfo.newPwd = ""
                applyInfo.noAuthFromCmd = False
                applyInfo.openId = ""
                ' The port comes from the "Port" setting, defaulting to 7777. A non-numeric
                ' setting makes CInt throw, which the Catch below turns into a False result
                ' carrying the exception message.
                applyInfo.port = CInt(WebPubFunc.GetSettings("Port", "7777"))
                applyInfo.pwd = pwd
                applyInfo.server = esServerName
                applyInfo.uidMatchedByFp = 0
                applyInfo.userVerifyLevel = 0
                applyInfo.verCode = verCode

                ' GetInitConn fills cc and cs. On failure, the repository's error text is prefixed
                ' with resource S00023, and nothing has been written to the session yet.
                If Not repo.GetInitConn(applyInfo, cc, cs) Then

                    errDesc = rm.GetString("S00023") + repo.ErrDescription
                    Return False
                End If
                ' The state is marked as web before AfterLogin and the later components receive
                ' it.
                cs.isWeb = True

                loginErrResult = cc.loginErrResult
                thisConn.loginAppName = db
                ' The stored login type is LT_LocalAcct whatever loginType was passed in, while
                ' the apply record above used the caller's value.
                thisConn.loginType = CESEnum_LoginType.LT_LocalAcct
                thisConn.m_stateForEsCore3 = cs
                thisConn.clnVersion = cs.clientInfo.version

                ' The chart folder one level above the current request path is passed with a
                ' trailing backslash. AfterLogin strips that backslash for workDir, but it passes
                ' the path unchanged to localDB.NewDB.
                AfterLogin(thisConn, True, session, httpServer.MapPath("../chart") + "\", True)

            Catch ex As Exception
                ' Errors raised inside AfterLogin arrive here. If a server session id was already
                ' assigned, logout releases it and the whole session is cleared, so no partly
                ' built connection stays behind.
                If thisConn.m_stateForEsCore3.loginInfo.sesId <> "" Then
                    logout(session)
                    session.Clear()
                End If
                errDesc = ex.Message
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Completes a connInfo whose m_stateForEsCore3 is already filled in, then stores it in the
        ''' session under "conn". Both Login and other callers use it, and each failing step raises
        ''' an error instead of returning a result.
        ''' </summary>
        Public Shared Sub AfterLogin(ByRef thisConn As connInfo, ByVal addLog As Boolean, ByVal session As HttpSessionState, _
        Optional ByVal path As String = "", Optional ByVal getLoginOtherInfo As Boolean = True)

            thisConn.UserLoginName = thisConn.m_stateForEsCore3.loginInfo.userLogin
            thisConn.connCount = 1
            ' TerminateSession reads this flag later to decide whether to write a logout log
            ' entry.
            thisConn.addLogOnLogout = addLog


            Dim rUser As ESUserRepo = New ESUserRepo
            ' This repository connection is reused at the end of the sub to load the user's
            ' options, so it is opened before the role lookup.
            rUser.Connect(thisConn.m_stateForEsCore3, "", "")

            ' With getLoginOtherInfo False, the role flags and the feature value are not
            ' refreshed, and whatever loginInfo already holds is kept.
            If getLoginOtherInfo Then
                Dim lUser As ESUser = rUser.GetOne(thisConn.m_stateForEsCore3.loginInfo.userId, Nothing, True, False, True, False, Nothing)
                If lUser Is Nothing Then
                    ' GetOne returns Nothing on failure. Err.Raise turns the repository's error
                    ' into an exception for the caller, which Login catches.
                    Err.Raise(rUser.ErrNumber, , rUser.ErrDescription)
                End If

                thisConn.m_stateForEsCore3.loginInfo.isAdmin = lUser.IsAdministrator
                thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin = lUser.IsDeptAdmin
                thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin = lUser.IsProcAdmin
                thisConn.m_stateForEsCore3.loginInfo.isAuthAdmin = lUser.IsAuthAdmin

                thisConn.m_stateForEsCore3.loginInfo.isDesigner = lUser.IsDesigner
                thisConn.m_stateForEsCore3.loginInfo.chargeDeptId = lUser.ChargeDeptIds

                Dim aoElecStamp As New CoESOakLib.cESOakReg
                With thisConn.m_stateForEsCore3
                    If Not aoElecStamp.s4(.server, .port, .db, .token, _
                    .isLocal, -1, .loginInfo.sesId, thisConn.clnVersion, _
                    thisConn.feature, _
                    thisConn.un) Then
                        ' A False result raises the component's own error number and description.
                        Err.Raise(aoElecStamp.errNumber, , aoElecStamp.errDescription)
                    End If
                End With
                thisConn.m_stateForEsCore3.loginInfo.feature = thisConn.feature
                ' A feature value of zero or less stores the connInfo in the session and then
                ' raises -403. The raise skips the account day, local database and options steps,
                ' so the stored connInfo stays only partly filled.
                If thisConn.feature <= 0 Then
                    session.Item("conn") = thisConn '以免前台初始化不完成
                    Err.Raise(-403, , Global.ESWeb10.Resources.res.S00023 + "此版本不支持 web")
                End If
            End If

            '得到sqlServer版本
            If thisConn.m_stateForEsCore3.dbmsType = DBMSTypes.SqlServer Then thisConn.m_stateForEsCore3.dbMajorVersion = DBHelper.GetSqlServerVer(thisConn.m_stateForEsCore3)

            Dim oEsHome As New ESHome
            Dim oRepo As New ESHomeRepo
            oRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            ' The returned object is read for AcctDay without a Nothing check.
            oEsHome = oRepo.GetOne(True)


            thisConn.AcctDay = oEsHome.AcctDay

            ' Set to True unconditionally on every login.
            thisConn.HasWorkFlow = True

            oEsHome = Nothing

            ' For example, "D:\site\chart\" becomes "D:\site\chart", while an empty path stays "".
            thisConn.m_stateForEsCore3.loginInfo.workDir = CStr(IIf(path.EndsWith("\"), path.Substring(0, path.Length - 1), path))
            ' The local database is created from the unstripped path.
            localDB.NewDB(thisConn, path, False)

            If addLog Then
                ' The login log entry is written only when addLog is True. Login always passes
                ' True.
                ESVbPub2.AddLog(thisConn, res.S00290 + " - " + res.S00020, res.S00020)
            End If
            ' A userId of 0 skips loading options, so m_oUserOption and DftRtId keep any earlier
            ' values.
            If thisConn.m_stateForEsCore3.loginInfo.userId <> 0 Then
                thisConn.m_oUserOption = rUser.GetOption(thisConn.m_stateForEsCore3.loginInfo.userId)
                thisConn.DftRtId = thisConn.m_oUserOption.DftRtId
            End If

            ' The session is written last, so after a successful run callers see a fully filled
            ' connInfo.
            session.Item("conn") = thisConn
        End Sub

        ''' <summary>
        ''' Returns at once when no connection is stored. Every error inside is swallowed, so the
        ''' page calling logout never sees a failure.
        ''' </summary>
        Public Shared Sub logout(ByVal session As HttpSessionState)
            If session.Item("conn") Is Nothing Then Exit Sub
            Try
                Dim thisConn As connInfo = session.Item("conn")
                If thisConn.m_stateForEsCore3.loginInfo.sesId Is Nothing Then Exit Sub

                ' Each stored book is checked in with the default removeBookFromSession True,
                ' which also deletes its local rows. The whole table is then dropped from the
                ' session.
                If session.Item("bookDatas") IsNot Nothing Then
                    Dim hBookDatas As Hashtable = session.Item("bookDatas")
                    If hBookDatas.Count > 0 Then

                        For Each bookData As BookData In hBookDatas.Values
                            checkInBook(thisConn, bookData.thisBook)
                        Next
                    End If

                    session.Item("bookDatas") = Nothing
                End If

                ' The session is terminated only after the books are checked in, because
                ' checkInBook still needs the connection and the local database that
                ' TerminateSession closes.
                TerminateSession(thisConn)

                If session.Item("ImSocket") IsNot Nothing Then session.Item("ImSocket") = Nothing
                If session.Item("DicMsg") IsNot Nothing Then session.Item("DicMsg") = Nothing
                If session.Item("ServerName") IsNot Nothing Then session.Item("ServerName") = Nothing
            Catch ex As Exception

            End Try
            ' This runs even when an exception was swallowed above, so a failed logout still drops
            ' the stored connection.
            session.Item("conn") = Nothing
        End Sub

        ''' <summary>
        ''' Works in two independent phases. The first phase checks the book in on the server. The
        ''' second deletes its local rows. Errors in the first phase are swallowed, so the local
        ''' cleanup still runs.
        ''' </summary>
        Public Shared Sub checkInBook(ByRef thisConn As connInfo, ByRef thisBook As BookProp, Optional ByVal removeBookFromSession As Boolean = True)
            ' 取消check out
            Try
                Dim wiId As String = "" '当前工作项号
                Dim rcId As String = "" '案卷号

                ' Read-only books keep both ids as "", so the server check-in below is skipped for
                ' them.
                If Not thisBook.IsReadOnly Then
                    wiId = thisBook.WiId
                    rcId = thisBook.RcId

                    If wiId Is Nothing Then wiId = ""
                    If rcId Is Nothing Then rcId = ""
                End If

                ' When either id is present, the case and work item are checked in. Auto ids
                ' reserved for that pair under this session id are then freed.
                If wiId.Length > 0 Or rcId.Length > 0 Then
                    Dim oWob As New cESM
                    oWob.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

                    If Not oWob.CheckIn(rcId, wiId, False, True) Then Err.Raise(oWob.ErrNumber, , oWob.ErrDescription)

                    Dim rStdAutoIdRepo As New ESStdAutoIdRepo
                    rStdAutoIdRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                    rStdAutoIdRepo.FreeOrdered(rcId, wiId, thisConn.m_stateForEsCore3.loginInfo.sesId, Nothing)

                End If
            Catch ex As Exception
            End Try

            ' With False, the local rows are kept and only the server check-in happens.
            If Not removeBookFromSession Then Exit Sub
            Try
                ' All deletions share one transaction, so either every table loses the book's rows
                ' or, after a rollback, none does.
                thisConn.localDba.BeginTrans()
                Dim DelBookID As String
                DelBookID = "case_dd,case_dd_rf,case_dd_v,case_pic,case_link"

                Dim oESRtTables As New ESRtTables
                Dim oESRtTableRepo As New ESRtTableRepo
                oESRtTables = oESRtTableRepo.GetAll_Local(thisBook.RtId, thisConn.localDba)

                Dim tabCount As Integer = oESRtTables.Count
                For i As Integer = 0 To tabCount - 1
                    ' For example, a table with Id 12 in the index-reference style adds
                    ' ",T12_0,T12_1,T12_2". Any other style adds only ",T12".
                    If oESRtTables.Item(i).Style = CESEnum_TabStyle.V_表格索引引用 Then

                        DelBookID = DelBookID & ",T" & oESRtTables.Item(i).Id & "_0"
                        DelBookID = DelBookID & ",T" & oESRtTables.Item(i).Id & "_1"
                        DelBookID = DelBookID & ",T" & oESRtTables.Item(i).Id & "_2"
                    Else
                        DelBookID = DelBookID & ",T" & oESRtTables.Item(i).Id
                    End If
                Next
                delLocalTabBykk(DelBookID, thisBook.kk, thisConn.localDba)
                thisConn.localDba.CommitTrans()
            Catch ex As Exception
                ' The rollback undoes any deletions already made, and the exception is swallowed.
                thisConn.localDba.RollbackTrans()
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the rows matching kk from every table in a comma-separated list, one statement
        ''' per name. An empty list does nothing.
        ''' </summary>
        Private Shared Sub delLocalTabBykk( _
        ByVal tabNames As String, _
        ByVal kk As String, _
        ByRef conn As CLDBCommon.IDBAccessor _
        )
            If Len(tabNames) = 0 Then
            Else
                Dim names() As String = Split(tabNames, ",")
                Dim n As Integer

                For n = 0 To UBound(names)
                    ' Single quotes in kk are doubled before it is embedded, so a value like a'b
                    ' is sent as 'a''b'.
                    conn.ExecSql("delete from " + names(n) + " where kk='" + Replace(kk, "'", "''") + "'", Nothing, Nothing, False, Nothing)
                Next
            End If

        End Sub


        ''' <summary>
        ''' A Nothing session id means the server session was never opened, so there is nothing to
        ''' end.
        ''' </summary>
        Public Shared Sub TerminateSession(ByRef thisConn As connInfo)
            If thisConn.m_stateForEsCore3.loginInfo.sesId Is Nothing Then Exit Sub

            Try

                Dim oWob As New cESM
                oWob.Connect(thisConn.m_stateForEsCore3, "", "")

                ' The logout entry is written before the server session is terminated, since
                ' AddLog still needs the live connection.
                If thisConn.addLogOnLogout Then
                    ESVbPub2.AddLog(thisConn, res.S00290 + " - " + res.S00211, res.S00210)
                End If

                oWob.TerminateSession(thisConn.m_stateForEsCore3.loginInfo.sesId)

                ' After this, the shared database accessor for this state is removed and the local
                ' database is closed and released. All errors are swallowed.
                DBHelper.RemoveDba(thisConn.m_stateForEsCore3)

                If Not thisConn.localDba Is Nothing Then
                    thisConn.localDba.CloseConn()
                    thisConn.localDba = Nothing
                End If

            Catch ex As Exception
            End Try
            ' Runs even when the steps above failed.
            GC.Collect()
        End Sub


#Region "从当前页保存book到session里"
        ''' <summary>
        ''' Page overload that forwards to the session overload.
        ''' </summary>
        Public Shared Sub SaveBookToSession(ByRef page As Page, ByRef paraBaseBook As BaseBook)
            Dim pageSession As HttpSessionState = page.Session
            SaveBookToSession(pageSession, paraBaseBook)
        End Sub
        ''' <summary>
        ''' Snapshots the book into a new BookData and stores it under its kk. Saving the same kk
        ''' again replaces the earlier snapshot, so the table never holds two entries for one book.
        ''' </summary>
        Public Shared Sub SaveBookToSession(ByRef session As HttpSessionState, ByRef moBaseBook As BaseBook)
            Dim hBookDatas As Hashtable = session.Item("bookDatas")

            Dim bookKey As String
            Dim bData As New BookData
            moBaseBook.toSession(bData)

            ' The Hashtable is created on the first save in a session.
            If hBookDatas Is Nothing Then hBookDatas = New Hashtable
            bookKey = moBaseBook.BookProp.kk

            If hBookDatas.ContainsKey(bookKey) Then
                hBookDatas.Item(bookKey) = bData
            Else
                hBookDatas.Add(bookKey, bData)
            End If

            If hBookDatas IsNot Nothing Then
                session.Item("bookDatas") = hBookDatas

            End If
        End Sub
#End Region


        Public Shared Function SetFldStdInfoOnDynamic(ByVal f As ESRtField, _
        ByVal stdNameOrId As String, ByVal stdType As CESEnum_StdType) As ESRtFldStd

            Dim fStd As ESRtFldStd
            ' The Std type is looked up by numeric id, where a non-numeric stdNameOrId makes CInt
            ' throw. Any other type uses the key name_typeNumber: for example, name "Area" with a
            ' type whose value is 2 gives "Area_2".
            If stdType = CESEnum_StdType.Std Then
                ' 仅限于dropdown模式
                fStd = f.FldStdList.ItemById(CInt(stdNameOrId))
            Else
                fStd = f.FldStdList.Item(stdNameOrId & "_" & CStr(CInt(stdType)))
            End If

            Return fStd
        End Function

        ''' <summary>
        ''' Copies the settings of a matching standard onto an xlField. It scans the field's own
        ''' list and uses the first match.
        ''' </summary>
        Public Shared Sub SetFldStdInfoOnDynamic(ByVal f As xlField, _
        ByVal stdNameOrId As String, ByVal stdType As CESEnum_StdType)

            Dim fStd As ESRtFldStd
            If stdType = CESEnum_StdType.Std Then
                ' 仅限于dropdown模式
                For i As Integer = 0 To f.m_oFldStdList.Count - 1
                    ' The Std type matches by StdId against the number parsed from stdNameOrId.
                    ' Other types need both StdName and StdType to match.
                    If f.m_oFldStdList.Item(i).StdId = CDbl(stdNameOrId) Then
                        fStd = f.m_oFldStdList.Item(i)
                        Exit For
                    End If
                Next
            Else
                For i As Integer = 0 To f.m_oFldStdList.Count - 1
                    If f.m_oFldStdList.Item(i).StdName = stdNameOrId AndAlso _
                    f.m_oFldStdList.Item(i).StdType = stdType Then
                        fStd = f.m_oFldStdList.Item(i)
                        Exit For
                    End If
                Next
            End If
            ' When nothing matches, or the match has StdId 0, the field is left unchanged.
            If fStd Is Nothing OrElse fStd.StdId = 0 Then Exit Sub


            With fStd
                f.StdType = .StdType
                f.stdName = .StdName
                f.StdFilter = .StdFilter
                f.StdFilterSpec = .StdFilterSpec
                ' The Boolean flag is stored on the field as 1 or 0.
                f.StdMia = IIf(.StdMia, 1, 0)
                f.TreeSeparateFill = .TreeSeparateFill

                f.multiSelList = .MultiSel
                f.ListFill = .ListFill

            End With

        End Sub


        ''' <summary>
        ''' 离开页面时调用，删除session中的bookdata信息，并checkin
        ''' </summary>
        Public Shared Sub checkInAtLeave(ByVal page As Page, ByVal bookKey As String, _
        Optional ByVal removeBookDataFromSession As Boolean = True, Optional ByVal isLastKK As Boolean = False _
        )
            ' Page overload that forwards to the session overload.
            checkInAtLeave(page.Session, bookKey, removeBookDataFromSession, isLastKK)
        End Sub

        ''' <summary>
        ''' Returns silently when there is no connection, no book table, an empty table or no entry
        ''' for bookKey, so it is harmless to call on every page exit.
        ''' </summary>
        Public Shared Sub checkInAtLeave(ByVal session As HttpSessionState, ByVal bookKey As String, _
        Optional ByVal removeBookDataFromSession As Boolean = True, Optional ByVal isLastKK As Boolean = False _
        )
            If session.Item("conn") Is Nothing Then Exit Sub

            If session.Item("bookDatas") Is Nothing Then Exit Sub

            Dim hBookDatas As Hashtable = session.Item("bookDatas")
            If hBookDatas.Count = 0 Then Exit Sub

            If Not hBookDatas.ContainsKey(bookKey) Then Exit Sub

            Dim thisConn As connInfo = session.Item("conn")
            Dim bookData As BookData = hBookDatas.Item(bookKey)

            ' The same flag controls both the local-row deletion inside checkInBook and the
            ' removal of the session entry, so the two stay consistent.
            checkInBook(thisConn, bookData.thisBook, removeBookDataFromSession)
            If removeBookDataFromSession Then
                DoRemoveBookDataFromSession(session, hBookDatas, bookKey)
            End If

        End Sub

        Public Shared Sub DoRemoveBookDataFromSession(ByVal page As Page, _
        ByRef hBookDatas As Hashtable, ByVal bookKey As String)
            ' Page overload that forwards to the session overload.
            DoRemoveBookDataFromSession(page.Session, hBookDatas, bookKey)
        End Sub
        Public Shared Sub DoRemoveBookDataFromSession(ByVal session As HttpSessionState, _
        ByRef hBookDatas As Hashtable, ByVal bookKey As String)
            hBookDatas.Remove(bookKey)
            ' The table is written back to the session only while entries remain.
            If hBookDatas.Count <> 0 Then
                session.Item("bookDatas") = hBookDatas
            End If
        End Sub

        ''' <summary>
        ''' Checks out the cases and work items, then processes them. A failed check-out returns the
        ''' component's error number as is. Later failures return adjusted numbers and check the
        ''' items back in. On success, no check-in is done here.
        ''' </summary>
        Public Shared Function DealWis(ByVal thisConn As connInfo, ByVal wiIds As String, ByVal data As String, ByVal rtId As String, ByVal rcIds As String, ByRef errNum As Integer, ByRef errDesc As String) As Boolean
            Dim oWob As New cESM
            Try
                oWob.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

                If Not oWob.CheckOut(rcIds, wiIds) Then
                    errNum = oWob.ErrNumber
                    errDesc = oWob.ErrDescription
                    Return False
                End If

                If Not oWob.DealWis(rtId, wiIds, data, rcIds) Then
                    ' For example, a component error of &H80040331 is returned as &H331, the same
                    ' range as the literal codes used in DeleteCase.
                    errNum = oWob.ErrNumber - &H80040000

                    errDesc = oWob.ErrDescription
                    oWob.CheckIn(rcIds, wiIds, False, True)
                    Return False
                End If


            Catch ex As Exception
                errNum = -1
                errDesc = ex.Message

                ' An exception reports -1 and still releases the checked-out items.
                oWob.CheckIn(rcIds, wiIds, False, True)
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Same check-out, act, check-in-on-failure pattern as DealWis, but the work items are sent
        ''' back with BatchBackWorkItem.
        ''' </summary>
        Public Shared Function BackWis(ByVal thisConn As connInfo, ByVal wiIds As String, ByVal data As String, ByVal rtId As String, ByVal rcIds As String, ByRef errNum As Integer, ByRef errDesc As String) As Boolean
            Dim oWob As New cESM
            Try


                oWob.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

                If Not oWob.CheckOut(rcIds, wiIds) Then
                    errNum = oWob.ErrNumber
                    errDesc = oWob.ErrDescription
                    Return False
                End If

                Dim errWis As String = ""
                If Not oWob.BatchBackWorkItem(rtId, wiIds, data, rcIds, errWis) Then
                    errNum = oWob.ErrNumber - &H80040000

                    errDesc = oWob.ErrDescription
                    oWob.CheckIn(rcIds, wiIds, False, True)
                    Return False
                End If


            Catch ex As Exception
                errNum = -1
                errDesc = ex.Message

                oWob.CheckIn(rcIds, wiIds, False, True)
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Connects without the local database key and returns the raw check-out result. No error
        ''' text is passed out to the caller.
        ''' </summary>
        Public Shared Function BatchCheckout(ByVal thisConn As connInfo, ByRef rcIds As String, ByRef wiIds As String) As Boolean

            Dim oWob As New cESM
            oWob.Connect(thisConn.m_stateForEsCore3, "", "")

            Return oWob.CheckOut(rcIds, wiIds)
        End Function

        ''' <summary>
        ''' Uses the same CheckIn arguments as checkInBook and the failure paths above.
        ''' </summary>
        Public Shared Function BatchCheckIn(ByVal thisConn As connInfo, ByVal rcIds As String, ByVal wiIds As String) As Boolean
            Dim oWob As New cESM
            oWob.Connect(thisConn.m_stateForEsCore3, "", "")

            Return oWob.CheckIn(rcIds, wiIds, False, True)
        End Function

#Region "获得下拉列表文本"
        ''' <summary>
        ''' Loads the dropdown definition for stdId, executes it, and collects the first column of
        ''' each row in order. An empty result gives an empty list.
        ''' </summary>
        Public Shared Function GetDropdown(ByVal thisConn As connInfo, ByVal stdId As Integer) As ArrayList
            Dim arrList As ArrayList = New ArrayList()
            Dim std As ESStdDropdown = New ESStdDropdown
            Dim oRepos As ESStdDropdownRepo = New ESStdDropdownRepo
            oRepos.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            std = oRepos.GetOne(stdId)
            '判断，查询数据库只返回字段需要的内容
            Dim rs As New CLDBCommon.IESRecordset
            rs = oRepos.Execute(std)

            Do Until rs.eof
                arrList.Add(rs.Fields(0))
                rs.MoveNext()
            Loop
            Return arrList
        End Function
#End Region

        ''' <summary>
        ''' 删除案卷
        ''' </summary>
        Public Shared Function DeleteCase(ByVal thisConn As connInfo, ByVal rcId As String, ByVal rtId As String, ByVal mRm As ResourceManager, ByRef sDesc As String, ByRef errNum As Integer, ByRef errDesc As String) As Boolean
            ' The incoming mRm is replaced, so messages always come from this assembly's
            ' resources.
            mRm = Global.ESWeb10.Resources.res.ResourceManager

            Dim rcCur As String = ""
            Dim isDeletedByOthers As Boolean
            Dim isDeletedByMe As Boolean
            Dim bIsAuthAdmin As Boolean
            Dim oRepo As cRepCaseRepo = New cRepCaseRepo
            oRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            ' The case's state is checked before deleting. A failed check returns the adjusted
            ' error number. Otherwise the next two tests decide whether the delete may go ahead.
            If Not oRepo.CheckState(rcId, "", "", isDeletedByOthers, rcCur, sDesc, isDeletedByMe, bIsAuthAdmin) Then
                errNum = oRepo.ErrNumber - &H80040000
                errDesc = oRepo.ErrDescription
                Return False
            End If
            If Not isDeletedByMe Then
                ' Deletion requires isDeletedByMe to be True. Otherwise the call returns code
                ' &H331 with message S00309.
                errNum = &H331
                errDesc = mRm.GetString("S00309")
                Return False
            End If
            If isDeletedByOthers Then
                errNum = &H337
                ' When another user holds the case, message S00233 is formatted with rcCur and
                ' code &H337 is returned.
                errDesc = PubWeb.rmFunc(mRm.GetString("S00233"), rcCur)
                Return False
            End If

            Dim oESM As New cESM
            oESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

            ' The delete runs only after both state checks pass. A failure returns the adjusted
            ' error number.
            If Not oESM.CaseDelete(rcId, rtId, False, "") Then
                errNum = oESM.ErrNumber - &H80040000
                errDesc = oESM.ErrDescription
                Return False
            End If
            Return True
        End Function

        Public Shared Function Undo(ByVal thisConn As connInfo, ByVal wiId As String, ByRef errNum As Integer, ByRef errDesc As String, ByVal rcId As String) As Boolean
            Dim rm As resourcemanager = Global.ESWeb10.Resources.res.ResourceManager

            Dim bHasNext As Boolean
            Dim isDeletedByMe As Boolean
            Dim oRepo As cRepCaseRepo = New cRepCaseRepo
            oRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            ' This overload returns the flag directly, so failure is detected through ErrNumber
            ' being non-zero rather than through the result.
            isDeletedByMe = oRepo.CheckState(rcId)
            If oRepo.ErrNumber <> 0 Then
                errNum = oRepo.ErrNumber - &H80040000
                errDesc = oRepo.ErrDescription
                Return False
            End If
            If Not isDeletedByMe Then
                errNum = &H331
                errDesc = rm.GetString("S00309")
                Return False
            End If
            Dim oESM As New cESM

            oESM.Connect(thisConn.m_stateForEsCore3, "", "")

            ' Only process administrators and administrators have NextStepsHasCom evaluated.
            ' Everyone else passes False to Undo.
            If thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin OrElse thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
                bHasNext = oESM.NextStepsHasCom(wiId)
            End If

            Dim rcCur As String
            Dim sEnCurWiId As String
            ' A failed undo returns the adjusted error number and the component's description.
            If Not oESM.Undo(wiId, sEnCurWiId, rcCur, bHasNext) Then
                errNum = oESM.ErrNumber - &H80040000
                errDesc = oESM.ErrDescription
                Return False
            End If
            Return True
        End Function
    End Class
End Namespace
