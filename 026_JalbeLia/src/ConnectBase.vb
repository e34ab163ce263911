' Bridges an Excel COM add-in to a reporting session object, g_oXlMain, which this class creates
' only in outerLogin, after an outside client hands over its operator. ConnectBase listens to
' Excel application events and to events from an xlOperator. It forwards ribbon clicks, sheet
' edits, selection, save, print and close to the session, mostly after NeedHookExlEvent_ confirms
' that a user is logged in and that the active book type qualifies. The expected order is
' OnConnect, then login (which launches the client), then outerLogin (which builds the session and
' sets _bLogined), and finally afterLogout or OnDisconnect to tear it down. Most forwarding
' methods treat a COMException as a lost session and call m_oOperator.logout, while other
' exceptions are swallowed or shown.
Imports System.IO
Imports System.Threading
Imports System.Threading.Thread
Imports System.Windows.Forms
Imports ADODB
Imports CLDBCommon
Imports ESBase.Lib.HttpWebRequest
Imports ESBase.Util
Imports ESCore.Common
Imports ESXl
Imports ObtaTor
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Newtonsoft.Json
Imports Ocx11.Func
Imports ESDataModel.Report
Imports EsFPCore.Util

''' <summary>
''' Holds the add-in's connection state: the Excel application whose events it handles, the operator
''' objects, and the login flags that gate the forwarding calls. Most members are thin wrappers
''' whose only logic is the gate, the argument preparation and the mapping of errors to logout.
''' </summary>
Friend Class ConnectBase
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject
    ''' <summary>
    ''' Set from m_oXl in setApp and cleared in OnDisconnect; because it is WithEvents, the m_oApp_*
    ''' handlers below fire only while it holds the application.
    ''' </summary>
    Private WithEvents m_oApp As Excel.Application
    ''' <summary>
    ''' The same instance is returned by GetXlOperator and handed to the client through SetExcelOpt
    ''' during outerLogin.
    ''' </summary>
    Private m_oJalbeLiaOperator As JalbeLiaOperator
    ''' <summary>
    ''' Its OnPasteVOnly, afterLogout and ButtonClick events are handled below, and it supplies the
    ''' menu, logout and application-attribute calls used throughout.
    ''' </summary>
    Private WithEvents m_oOperator As xlOperator
    ''' <summary>
    ''' No Handles clause in this class refers to it; it is only created in the constructor and kept
    ''' alive by this field.
    ''' </summary>
    Private WithEvents m_oObtaTorEventCatch As ObtaTorEventCatch
    ''' <summary>
    ''' True only from the end of a successful outerLogin until the afterLogout event; nearly every
    ''' entry point returns early while it is False.
    ''' </summary>
    Private _bLogined As Boolean = False
    ''' <summary>
    ''' Marks that login added a blank workbook only to have an ActiveWorkbook path to pass to the
    ''' client; login's failure path or outerLogin then closes Workbooks(1) and clears the flag.
    ''' </summary>
    Private _addWorkBook As Boolean = False

    ''' <summary>
    ''' Culture captured on the first setCustomLanguage call and used to restore the thread when the
    ''' configured language is default.
    ''' </summary>
    Private m_sLanguageDefault As String
    ''' <summary>
    ''' UI culture captured alongside m_sLanguageDefault; the IsNullOrEmpty checks mean both are
    ''' recorded once and never overwritten.
    ''' </summary>
    Private m_sUILanguageDefault As String
    ''' <summary>
    ''' Creates the helper objects up front, so the WithEvents operator is wired before OnConnect
    ''' attaches the Excel application.
    ''' </summary>
    Public Sub New()
        m_oOperator = New xlOperator
        m_oJalbeLiaOperator = New JalbeLiaOperator
        m_oObtaTorEventCatch = New ObtaTorEventCatch()
    End Sub

    ''' <summary>
    ''' Returns the one JalbeLiaOperator built in the constructor; this class never replaces it on
    ''' login or logout.
    ''' </summary>
    Friend Function GetXlOperator() As JalbeLiaOperator
        GetXlOperator = m_oJalbeLiaOperator
    End Function

    ''' <summary>
    ''' Language runs first, so the thread culture is already set when setApp builds the menu.
    ''' </summary>
    Friend Sub OnConnect()
        setCustomLanguage()
        setApp()
    End Sub

    ''' <summary>
    ''' Applies the language from the settings file to the current thread's culture and UI culture.
    ''' For example, a setting of ja sets both to ja; a later setting of default restores the
    ''' recorded startup pair, but only if either current value differs from it. A value outside the
    ''' list, or any exception, leaves the thread unchanged.
    ''' </summary>
    Public Sub setCustomLanguage()
        Try
            If String.IsNullOrEmpty(m_sLanguageDefault) Then
                m_sLanguageDefault = System.Globalization.CultureInfo.CurrentCulture.ToString()
            End If
            If String.IsNullOrEmpty(m_sUILanguageDefault) Then
                m_sUILanguageDefault = System.Globalization.CultureInfo.CurrentUICulture.ToString()
            End If

            ' The settings helper must be given the add-in directory before GetLanguage reads from
            ' it.
            SettingXmlHelper.SetAppPath(My.Application.Info.DirectoryPath)

            Dim sLanguageID As String = SettingXmlHelper.GetLanguage()
            ' The setting is matched against this comma-separated list; an ID that is not in the
            ' list exits with both cultures untouched.
            If ItemExists(sLanguageID, "zh-cn,en,zh-tw,ja,ko,th,vi,ar,da,de,fr,id,it,pt,es,sv,ru,default", ",") = False Then Exit Sub
            If sLanguageID <> "default" Then
                ' GetCultureInfo throws for a name it does not recognise, so such a setting ends
                ' in the silent catch with the cultures unchanged.
                Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(sLanguageID)
                If ci IsNot Nothing Then
                    System.Threading.Thread.CurrentThread.CurrentCulture = ci
                    System.Threading.Thread.CurrentThread.CurrentUICulture = ci
                End If
            Else
                ' Restores only when either culture has drifted from its recorded startup value;
                ' the format culture and the UI culture are then reset together, each from its own
                ' recorded name.
                If System.Threading.Thread.CurrentThread.CurrentUICulture.ToString() <> m_sUILanguageDefault OrElse System.Threading.Thread.CurrentThread.CurrentCulture.ToString() <> m_sLanguageDefault Then
                    Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(m_sLanguageDefault)
                    System.Threading.Thread.CurrentThread.CurrentCulture = ci
                    System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.GetCultureInfo(m_sUILanguageDefault)
                Else
                    '中文，默认不用处理。
                End If
            End If
        Catch ex As Exception
            'no need read
        End Try
    End Sub

    ''' <summary>
    ''' Attaches the Excel application to m_oApp so the WithEvents handlers start firing, then
    ''' refreshes the registry and application info, loads the custom UI state and builds the menu.
    ''' </summary>
    Private Sub setApp()
        m_oApp = m_oXl
        ExcelAddin.delRegKey()
        ExcelAddin.setAppInfo()
        CustomUIState.getUIState()
        m_oOperator.initMenu()

        If g_bEqualOrGreaterExcel2007 = True Then
        End If
    End Sub

    ''' <summary>
    ''' Tears down the setup: the menu is removed, the registry key deleted, the session told to
    ''' disconnect, and then the references are dropped. On Error Resume Next lets each later step
    ''' run even when an earlier one fails, so the three references are always cleared.
    ''' </summary>
    Friend Sub OnDisconnect()
        On Error Resume Next
        m_oOperator.deleteMenu()
        ExcelAddin.delRegKey()
        If g_oXlMain IsNot Nothing Then
            g_oXlMain.OnDisconnect()
        End If
        m_oApp = Nothing
        m_oOperator = Nothing
        g_oXlMain = Nothing
    End Sub

    ''' <summary>
    ''' Asks the session to close Excel only while logged in with a session present. A COMException
    ''' there is taken to mean the session is gone and triggers logout; any other error is ignored.
    ''' </summary>
    Friend Sub closeMe()
        If _bLogined = False Then
            Exit Sub
        End If
        If g_oXlMain Is Nothing Then
            Exit Sub
        End If
        Try
            g_oXlMain.CloseExcel()
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub ShowHelp()
        '如果需要将excel 的帮助窗体改为自定义的url 或者需要改为其他的自定义形式，
        '需要同时改 obtaTor RibbonManager 类 里面ESHELP 的那个函数，同时还要改EsXlUI 中的DialogManager 里面的showhelp函数。
        BaseForm.ShowHelp()
    End Sub

    ''' <summary>
    ''' Shows the about form, passing an empty version string, zeros and False to ShowAndReturn.
    ''' </summary>
    Friend Sub ShowAbout()
        Dim frm As New frm_AboutMe
        Dim strVersion As String = ""
        Dim iVersionNum As Integer = 0
        Dim getLatestVer As Boolean = False
        Dim onlySpecWiResult As Integer = 0
        Try
            If _bLogined AndAlso g_oXlMain IsNot Nothing Then
            End If
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
        frm.ShowAndReturn(strVersion, iVersionNum, getLatestVer, onlySpecWiResult)
        frm = Nothing
    End Sub

    ''' <summary>
    ''' Runs a stored procedure through the session without a result set (Rs Nothing, mode 0) and
    ''' returns its success flag. It returns False with errMsg untouched when NeedHookExlEvent_
    ''' fails, that is, when no user is logged in or no qualifying book type is active. A
    ''' COMException sets errMsg and logs out; any other exception only sets errMsg.
    ''' </summary>
    Friend Function ExecProc(ByVal ProcName As String, ByRef errMsg As String, ByVal ParamArray Args() As Object) As Boolean
        Try
            If NeedHookExlEvent_() = False Then
                Exit Function
            End If
            Dim tmpArgs() As Object = Nothing
            ' Working on tmpArgs keeps Args intact: ReDim Preserve allocates a new array, so the
            ' truncation below never changes the caller's array.
            tmpArgs = Args
            If tmpArgs IsNot Nothing Then
                Dim i As Integer
                ' The argument list ends at the first Nothing. With Args = {"a", 5, Nothing, "b"},
                ' i reaches 2 and ReDim Preserve tmpArgs(1) leaves {"a", 5}, so "b" is dropped
                ' too. A Nothing at index 0 gives tmpArgs(-1), an empty array.
                For i = 0 To UBound(tmpArgs)
                    If tmpArgs(i) Is Nothing Then
                        ReDim Preserve tmpArgs(i - 1)
                        Exit For
                    End If
                Next
            End If
            Return g_oXlMain.ExecProcedure(ProcName, Nothing, errMsg, 0, tmpArgs)
        Catch excep As System.Runtime.InteropServices.COMException
            errMsg = excep.Message
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as ExecProc except that rows come back through Rs and mode 1 is passed; the two methods
    ''' differ only in those two arguments.
    ''' </summary>
    Friend Function ExecQryProc(ByVal ProcName As String, ByRef Rs As Object, ByRef errMsg As String, ByVal ParamArray Args() As Object) As Boolean
        Try
            If NeedHookExlEvent_() = False Then
                Exit Function
            End If
            Dim tmpArgs() As Object = Nothing
            tmpArgs = Args
            If tmpArgs IsNot Nothing Then
                Dim i As Integer
                For i = 0 To UBound(tmpArgs)
                    If tmpArgs(i) Is Nothing Then
                        ReDim Preserve tmpArgs(i - 1)
                        Exit For
                    End If
                Next
            End If
            Return g_oXlMain.ExecProcedure(ProcName, Rs, errMsg, 1, tmpArgs)
        Catch excep As System.Runtime.InteropServices.COMException
            errMsg = excep.Message
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls a database function through the session and returns its rows through Rs. Arguments are
    ''' cut at the first Nothing, and gating and error handling follow ExecProc.
    ''' </summary>
    Friend Function GetByDBFunction(ByVal funcName As String, ByRef Rs As Object, ByRef errMsg As String, ByVal ParamArray Args() As Object) As Boolean
        Try
            If NeedHookExlEvent_() = False Then
                Exit Function
            End If
            Dim tmpArgs() As Object = Nothing '这个参数的复制是防止Excel 自动转化参数导致函数内部接受参数错误。自动转为了string 类型，有时候用XFUncLib.dll 里面的函数的时候会出现问题。
            tmpArgs = Args
            If tmpArgs IsNot Nothing Then
                Dim i As Integer
                For i = 0 To UBound(tmpArgs)
                    If tmpArgs(i) Is Nothing Then
                        ReDim Preserve tmpArgs(i - 1)
                        Exit For
                    End If
                Next
            End If
            Return g_oXlMain.GetByDBFunction(funcName, Rs, errMsg, tmpArgs)
        Catch excep As System.Runtime.InteropServices.COMException
            errMsg = excep.Message
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the remote disk through the session, passing op and errMsg ByRef straight through.
    ''' When the gate fails it exits without touching either.
    ''' </summary>
    Friend Sub NFS_OpenDisk(Optional ByRef op As String = "", Optional ByRef errMsg As String = "", Optional ByVal remotePath As String = "")
        Try
            If NeedHookExlEvent_() = False Then
                Exit Sub
            End If
            g_oXlMain.NFS_OpenDisk(op, errMsg, remotePath)
        Catch excep As System.Runtime.InteropServices.COMException
            errMsg = excep.Message
            m_oOperator.logout()
        Catch ex As Exception
            errMsg = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the session's listing string, or an empty string when the gate fails or any
    ''' exception occurs. errInfo is set on exceptions but not when the gate fails, so an empty
    ''' result alone does not show which case happened.
    ''' </summary>
    Friend Function NFS_listRemoteDir(ByVal readable As Boolean, ByVal writeable As Boolean, Optional ByRef errInfo As String = "") As String
        Try
            If NeedHookExlEvent_() = False Then
                Return ""
            End If
            Return g_oXlMain.NFS_listRemoteDir(readable, writeable, errInfo)
        Catch excep As System.Runtime.InteropServices.COMException
            errInfo = excep.Message
            m_oOperator.logout()
            Return ""
        Catch ex As Exception
            errInfo = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Uploads a local folder to a remote folder through the session. It returns False without
    ''' touching errInfo when no user is logged in or no qualifying book is active.
    ''' </summary>
    Friend Function NFS_uploadFolder(ByVal localFolder As String, ByVal remoteFolder As String, Optional ByRef errInfo As String = "") As Boolean
        Try
            If NeedHookExlEvent_() = False Then
                Return False
            End If
            Return g_oXlMain.NFS_uploadFolder(localFolder, remoteFolder, errInfo)
        Catch excep As System.Runtime.InteropServices.COMException
            errInfo = excep.Message
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            errInfo = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-file counterpart of NFS_uploadFolder, with the same gate, the same False on failure
    ''' and the same logout on a COMException.
    ''' </summary>
    Friend Function NFS_uploadFile(ByVal localFile As String, ByVal remoteFolder As String, Optional ByRef errInfo As String = "") As Boolean
        Try
            If NeedHookExlEvent_() = False Then
                Return False
            End If
            Return g_oXlMain.NFS_uploadFile(localFile, remoteFolder, errInfo)
        Catch excep As System.Runtime.InteropServices.COMException
            errInfo = excep.Message
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            errInfo = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Downloads a remote folder into a local folder; the order of the arguments is the reverse of
    ''' NFS_uploadFolder, remote first.
    ''' </summary>
    Friend Function NFS_downloadFolder(ByVal remoteFolder As String, ByVal localFolder As String, Optional ByRef errInfo As String = "") As Boolean
        Try
            If NeedHookExlEvent_() = False Then
                Return False
            End If
            Return g_oXlMain.NFS_downloadFolder(remoteFolder, localFolder, errInfo)
        Catch excep As System.Runtime.InteropServices.COMException
            errInfo = excep.Message
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            errInfo = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' newFileName defaults to an empty string and is passed to the session unchanged, together
    ''' with the remote file spec and the target folder.
    ''' </summary>
    Friend Function NFS_downloadFile(ByVal remoteFileSpec As String, ByVal localFolder As String, Optional ByVal newFileName As String = "", Optional ByRef errInfo As String = "") As Boolean
        Try
            If NeedHookExlEvent_() = False Then
                Return False
            End If
            Return g_oXlMain.NFS_downloadFile(remoteFileSpec, localFolder, newFileName, errInfo)
        Catch excep As System.Runtime.InteropServices.COMException
            errInfo = excep.Message
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            errInfo = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a remote folder; like the other remote-file wrappers, it needs only the loose gate,
    ''' not an active case book.
    ''' </summary>
    Friend Function NFS_createRemoteFolder(ByVal remoteFolder As String, Optional ByRef errInfo As String = "") As Boolean
        Try
            If NeedHookExlEvent_() = False Then
                Return False
            End If
            Return g_oXlMain.NFS_createRemoteFolder(remoteFolder, errInfo)
        Catch excep As System.Runtime.InteropServices.COMException
            errInfo = excep.Message
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            errInfo = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts the external client so that it can log in and later call outerLogin. True means only
    ''' that a process launch was issued, not that login finished. It returns False when already
    ''' logged in, when the client executable is missing from the add-in directory, or on a launch
    ''' failure other than FileNotFoundException.
    ''' </summary>
    Friend Function login(withPara As Boolean, server As String _
                          , port As Integer, appDb As String _
                          , UserLogin As String, UserPwd As String) As Boolean
        If _bLogined Then
            Exit Function '因为有时候外部调用这个函数，多人协同登录后，Addin75已经登录成功，再执行登陆函数，如果不加这个判断的话，会提示没有找到文件。
        End If
        Dim clientPath As String = ""
        ' The client executable must sit in the add-in's own directory.
        clientPath = My.Application.Info.DirectoryPath & "\" + "ES2012.exe"
        If File.Exists(clientPath) = False Then
            ShowError("file not found. " & clientPath, "JalbeLia AddIn")
            Return False
        End If

        Dim clientFileName As String = ""
        Dim cmd As String = ""
        Try

            ' The command line needs ActiveWorkbook.FullName, so with no workbook open a blank one
            ' is added and flagged for closing later.
            If m_oApp.Workbooks.Count = 0 Then
                m_oApp.Workbooks.Add()
                _addWorkBook = True
            End If
            clientFileName = """" + clientPath + """"
            ' The command is the literal 1 followed by the quoted workbook full name. With
            ' parameters it grows, for example to 1 "Book1" "srv" 8080 "db" "u" "p": the port is
            ' left unquoted and every string goes through QuoteArg.
            cmd = CStr(1) + " """ + m_oApp.ActiveWorkbook.FullName + """"
            If withPara Then
                cmd = cmd + " " + QuoteArg(server) + " " + CStr(port) + " " + QuoteArg(appDb) + " " + QuoteArg(UserLogin) + " " + QuoteArg(UserPwd)
            End If
            ' With Wait set to False, Shell returns as soon as the process has started.
            Shell(clientFileName + " " + cmd, AppWinStyle.NormalFocus, False)
            Return True
        Catch excep As System.IO.FileNotFoundException
            System.Diagnostics.Process.Start(clientFileName, cmd)
            Return True
        Catch ex As Exception  '这段代码是单元测试中应用。
            If _addWorkBook Then
                _addWorkBook = False
                If m_oApp.Workbooks.Count > 0 Then
                    m_oApp.Workbooks(1).Close()
                End If
            End If
            ShowError(ex, "JalbeLia AddIn")
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Parameterless overload used by the ribbon's login action; the client is started with only
    ''' the mode and workbook arguments.
    ''' </summary>
    Friend Function login() As Boolean
        Return login(False, "", 0, "", "", "")
    End Function

    ''' <summary>
    ''' Called with the client's operator object, which is used late-bound. The method reads the
    ''' init parameters from that object's InitParams JSON, builds and initialises g_oXlMain,
    ''' publishes the session into AppState, hands back m_oJalbeLiaOperator, refreshes the menus and
    ''' application attributes, and only then sets _bLogined. There is no Try block, so any failure
    ''' propagates to the caller with _bLogined still False.
    ''' </summary>
    Friend Function outerLogin(ByRef esclient11OperatorObj As Object) As Boolean
        Dim paramsJson As String = CStr(esclient11OperatorObj.InitParams)
        Dim Param As InitParams = New InitParams
        ' Each field is read by a separate DeserializeAnonymousType pass over the same JSON, with
        ' a one-property template that fixes the expected key and type. The JSON keys useDpi and
        ' fDpi land in ES2011useDpi and ES2011fDpi, and fDpi is read as a Double and narrowed with
        ' CSng.
        Param.conn = JsonConvert.DeserializeAnonymousType(paramsJson, New With {.conn = New CESTypeConnState}).conn
        Param.appPath = JsonConvert.DeserializeAnonymousType(paramsJson, New With {.appPath = ""}).appPath
        Param.cmdxml = JsonConvert.DeserializeAnonymousType(paramsJson, New With {.cmdxml = ""}).cmdxml
        Param.scax = JsonConvert.DeserializeAnonymousType(paramsJson, New With {.scax = ""}).scax
        Param.xlformat = JsonConvert.DeserializeAnonymousType(paramsJson, New With {.xlformat = 1}).xlformat
        Param.xlhost = JsonConvert.DeserializeAnonymousType(paramsJson, New With {.xlhost = 0}).xlhost
        Param.ES2011useDpi = JsonConvert.DeserializeAnonymousType(paramsJson, New With {.useDpi = False}).useDpi
        Param.ES2011fDpi = CSng(JsonConvert.DeserializeAnonymousType(paramsJson, New With {.fDpi = 1.0}).fDpi)
        ' The connection state goes into the global first and is copied into AppState further
        ' down.
        g_newConnState = Param.conn
        ' The session wraps the client's operator object, and m_oOperator.Host receives the same
        ' object.
        g_oXlMain = New ESXlMain(esclient11OperatorObj)
        m_oOperator.Host = esclient11OperatorObj
        g_oXlMain.Init(
            Param.conn, _
            Param.cmdxml, _
            Param.scax, _
            Param.xlhost, _
            Param.xlformat, _
            Param.appPath _
            , Param.ES2011useDpi _
            , Param.ES2011fDpi _
            , m_oOperator)
        ' The session as the add-in's operator and ObtaTor's events read it (AppState).
        AppState.XlMain = g_oXlMain
        AppState.ConnState = g_newConnState
        AppState.SessionManager = g_oEMnew
        AppState.CurrentUser = goUser
        AppState.AclRule = g_oAclRule
        esclient11OperatorObj.SetExcelOpt(m_oJalbeLiaOperator)

        ' Visual styles are enabled before any form is created, so forms shown later get themed
        ' controls.
        System.Windows.Forms.Application.EnableVisualStyles()

        '防止用宏VBA模仿鼠标单击首页「我要制单」按钮。 在EXCEL243行处会检查SyncContext参数是否赋值。
        Dim frm As Form = New Form '用于获取UI线程的上下文。
        ' Creating the Form above installs a Windows Forms synchronization context on this thread,
        ' so Current is not Nothing here, and the session stores it.
        g_oXlMain.SyncContext = System.Threading.SynchronizationContext.Current
        ' Menu state is pushed from the freshly initialised session's flags and lists before
        ' InvalidateAll, so the invalidated controls pick up the new values.
        m_oOperator.LoginMenuStateChanged( _
              g_oXlMain.TabVisible _
            , g_oXlMain.Security _
            , True _
            , g_oXlMain.IsDesigner _
            , g_oXlMain.TmpLists _
            , g_oXlMain.CaseLists _
            , g_oXlMain.ShortCutLists _
            )
        m_oOperator.InvalidateAll()
        ' The last argument inverts HideEditBox, so a session that hides the edit box passes
        ' False.
        m_oOperator.SetAppAttr(g_oXlMain.MoveDirect, g_oXlMain.StatusBar, (Not g_oXlMain.HideEditBox))
        ' Pairs with AddinRemove in the afterLogout handler, which removes the same add-in name
        ' and extension.
        m_oOperator.AddInAdd("ESFunc10", "xla")
        ' The blank workbook that login added only for its path is no longer needed once the
        ' session exists; the one closed is Workbooks(1).
        If _addWorkBook Then
            _addWorkBook = False
            If m_oApp.Workbooks.Count > 0 Then
                m_oApp.Workbooks(1).Close()
            End If
        End If
        ' Set last, so the handlers gated on _bLogined stay inactive until every step above has
        ' succeeded.
        _bLogined = True
        Return True

    End Function


    ''' <summary>
    ''' Tells whether the current session matches the given connection. Server, database and login
    ''' are compared case-insensitively through UCase, and the port must match exactly. For a
    ''' local-host session the server is not compared, so checkUserLogin("x", 8080, "DB", "u")
    ''' matches a local session on port 8080 with database db and login U.
    ''' </summary>
    Public Function checkUserLogin(ByVal server As String, ByVal port As Integer, ByVal appDb As String, ByVal uId As String) As Boolean
        Try
            Dim loginState As Boolean = (_bLogined AndAlso g_oXlMain IsNot Nothing)
            If loginState = False Then Return False
            If g_oXlMain.IsLocalHost Then
                Return (g_oXlMain.Port = port AndAlso UCase(g_oXlMain.DB) = UCase(appDb) AndAlso UCase(g_oXlMain.UserLogin) = UCase(uId))
            Else
                Return (UCase(g_oXlMain.Server) = UCase(server) AndAlso g_oXlMain.Port = port AndAlso UCase(g_oXlMain.DB) = UCase(appDb) AndAlso UCase(g_oXlMain.UserLogin) = UCase(uId))
            End If
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    '实现页面的粘贴Begin 
    Friend Sub onClickPaste(ByVal control As IRibbonControl, ByRef CancelDefault As Boolean)
        ' Paste goes to the operator only while logged in; otherwise CancelDefault is left as it
        ' came, so Excel's own paste proceeds.
        If _bLogined = False Then
            Exit Sub
        End If
        m_oOperator.onClickPaste(control, CancelDefault)
    End Sub
    '实现页面的粘贴End
    Friend Sub buttonClick(ByVal Id As String, Optional ByVal tmpName As String = "" _
                   , Optional ByVal nodeType As Integer = 0)
        ' Routes a ribbon button through its cached custom UI node. It normalises shape and
        ' picture IDs, skips invisible buttons, sets the edit-mode handling, and then calls either
        ' ShowRules or ButonClick with the node's MenuPara value.
        Try
            If _bLogined = False Then
                Exit Sub
            End If
            If Id.Contains("_Shape_") OrElse Id.Contains("_Picture_") Then
                ' Shape and picture variants share the plain button's node: Menu_Shape_5 and
                ' Menu_Picture_5 both become Menu_5.
                Id = Id.Replace("_Shape_", "_").Replace("_Picture_", "_")
            End If
            ' A missing node makes the GetAttribute call below throw, and the general catch
            ' swallows that, so an unknown ID does nothing.
            Dim node As System.Xml.XmlElement = CustomUIState.getNode(Id)
            'Control.Context.GetElementById(element - id); contain in custom UI,
            'but  Control.Context.GetElementById(element - id); return null in collection of cache.
            Dim Visible As Boolean = CBool(node.GetAttribute("Visible"))
            ' CBool throws on an empty or non-Boolean Visible attribute, which ends in the same
            ' silent catch.
            If Visible = False Then
                Exit Sub
            End If


            Dim invokeProc As Boolean = True
            ' These six menu IDs call ProcInEditMode with False; every other button passes True.
            If ItemExists(Id, "Menu_22,Menu_23,Menu_41,Menu_42,Menu_47,Menu_48", ",") Then
                '实体操作新增 
                invokeProc = False
            End If
            m_oOperator.ProcInEditMode(invokeProc)

            Dim MyHwnd As Integer = 0
            ' Focus is saved and restored only for the batch print case on Excel 2010 or later.
            ' The add-in's window handle is taken before the click, and if another window is in
            ' the foreground afterwards, ActiveProcByHwnd brings it back.
            Dim getFocus As Boolean = (CInt(node.GetAttribute("MenuPara")) = CESEnum_MenuPara.BatchPrintCase AndAlso g_bEqualOrGreaterExcel2010)
            If getFocus Then MyHwnd = m_oOperator.MyHwnd()
            ' RulesCheck goes to ShowRules; every other MenuPara value goes to ButonClick with
            ' tmpName and nodeType.
            If CInt(node.GetAttribute("MenuPara")) = CESEnum_MenuPara.RulesCheck Then
                g_oXlMain.ShowRules()
            Else
                g_oXlMain.ButonClick(CInt(node.GetAttribute("MenuPara")), tmpName _
                                 , nodeType)
            End If
            If getFocus Then
                Dim nowForeHwnd As IntPtr = NativeMethods.GetForegroundWindow()
                If New IntPtr(MyHwnd) <> nowForeHwnd Then
                    ActiveProcByHwnd(MyHwnd)
                End If
            End If
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Recent-menu shortcuts create a case in the same way as newCaseClick, but with
    ''' clickedRecentMenu set to True.
    ''' </summary>
    Friend Sub shortCutClick(ByVal Id As String)
        NewCase(Id, True)
    End Sub

    ''' <summary>
    ''' Applies the rule bound to a ribbon node. The node must exist and carry a non-empty ruleId,
    ''' and its ruleType and Label are passed along. Unlike most entry points, any exception, COM or
    ''' not, is shown in a message box and does not log out.
    ''' </summary>
    Friend Sub ruleCutClick(ByVal Id As String)
        Try
            If _bLogined = False Then
                Exit Sub
            End If
            Dim node As System.Xml.XmlElement = CustomUIState.getNode(Id)
            If node Is Nothing Then
                Exit Sub
            End If
            Dim ruleId As String = node.GetAttribute("ruleId")
            If String.IsNullOrEmpty(ruleId) Then
                Exit Sub
            End If
            Dim ruleType As String = node.GetAttribute("ruleType")
            Dim tmpName As String = node.GetAttribute("Label")
            g_oXlMain.RuleCutApply(ruleId, tmpName, ruleType)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies an operation group from the node's grpId; a missing node or an empty grpId does
    ''' nothing. Errors are shown in a message box instead of triggering logout.
    ''' </summary>
    Friend Sub grpCutClick(ByVal Id As String)
        Try
            If _bLogined = False Then
                Exit Sub
            End If
            Dim node As System.Xml.XmlElement = CustomUIState.getNode(Id)
            If node Is Nothing Then
                Exit Sub
            End If
            Dim grpId As String = node.GetAttribute("grpId")
            If String.IsNullOrEmpty(grpId) Then
                Exit Sub
            End If
            Dim tmpName As String = node.GetAttribute("Label")
            g_oXlMain.OpGrpApply(grpId)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new case from the normal menu, passing clickedRecentMenu False.
    ''' </summary>
    Friend Sub newCaseClick(ByVal Id As String)
        NewCase(Id, False)
    End Sub

    ''' <summary>
    ''' Shared by newCaseClick and shortCutClick. Both need a logged-in state and a node with a
    ''' non-empty rtId, whose Label becomes the name passed with it, and clickedRecentMenu is passed
    ''' through unchanged.
    ''' </summary>
    Private Sub NewCase(ByVal id As String, ByVal clickedRecentMenu As Boolean)
        Try
            If _bLogined = False Then
                Exit Sub
            End If
            Dim node As System.Xml.XmlElement = CustomUIState.getNode(id)
            If node Is Nothing Then
                Exit Sub
            End If
            Dim rtId As String = node.GetAttribute("rtId")
            If String.IsNullOrEmpty(rtId) Then
                Exit Sub
            End If
            Dim tmpName As String = node.GetAttribute("Label")
            g_oXlMain.NewCase(rtId, tmpName, clickedRecentMenu)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the template named by the node's rtId and Label. Only a COMException triggers logout;
    ''' any other exception is ignored.
    ''' </summary>
    Friend Sub openTmpClick(ByVal Id As String)
        Try
            If _bLogined = False Then
                Exit Sub
            End If
            Dim node As System.Xml.XmlElement = CustomUIState.getNode(Id)
            If node Is Nothing Then
                Exit Sub
            End If
            Dim rtId As String = node.GetAttribute("rtId")
            Dim tmpName As String = node.GetAttribute("Label")
            node = Nothing
            ' XmlElement.GetAttribute returns an empty string for a missing attribute, so a node
            ' without rtId reaches this check and exits instead of throwing.
            If rtId.Length = 0 Then
                Exit Sub
            End If
            openTmp(rtId, tmpName)
        Catch excep As System.Runtime.InteropServices.COMException
            ' 如果是客户端正常退出execel导致，那么不应该弹出下面的消息框。 非正常的才弹出
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Defaults to True, treating the file as not a case book, whenever no user is logged in or the
    ''' check fails.
    ''' </summary>
    Friend Function isNotCaseBook(ByVal fileName As String) As Boolean
        Try
            If _bLogined = False Then
                Return True
            End If
            Return g_oXlMain.IsNotCaseBook(fileName)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Forwards a work item with -1 as the third argument. It is gated only on _bLogined, not on
    ''' the book type.
    ''' </summary>
    Friend Sub dealWi(ByVal rcId As String, ByVal wiId As String)
        Try
            If _bLogined = False Then
                Exit Sub
            End If
            g_oXlMain.DealWi(rcId, wiId, -1)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts a link at a sheet index and cell, only while a case book is active. If any of sh, r
    ''' or c is 0, all three are replaced from the active sheet and cell: AddLink(p, 2, 5, 0) with
    ''' C4 active on sheet 1 uses (1, 4, 3), discarding the 2 and the 5.
    ''' </summary>
    Friend Sub AddLink(ByVal path As String, Optional ByVal sh As Integer = 0, Optional ByVal r As Integer = 0 _
       , Optional ByVal c As Integer = 0)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            If sh = 0 OrElse r = 0 OrElse c = 0 Then
                ' On a chart sheet TryCast gives Nothing, so reading .Index throws and the silent
                ' catch ends the call.
                sh = TryCast(m_oXl.ActiveSheet, Excel.Worksheet).Index
                With m_oXl.ActiveCell
                    r = .Row
                    c = .Column
                End With
            End If
            g_oXlMain.AddLink(path, sh, r, c)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    '增加 图片操作
    Friend Sub AddPicture(ByVal path As String, Optional ByVal sh As Integer = 0, Optional ByVal r As Integer = 0 _
        , Optional ByVal c As Integer = 0)
        ' Uses the same case-book gate and the same all-or-nothing defaulting of sheet, row and
        ' column as AddLink.
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            If sh = 0 OrElse r = 0 OrElse c = 0 Then
                sh = TryCast(m_oXl.ActiveSheet, Excel.Worksheet).Index
                With m_oXl.ActiveCell
                    r = .Row
                    c = .Column
                End With
            End If
            g_oXlMain.AddPicture(path, sh, r, c)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current case through the session, passing False as the last argument. It returns
    ''' False without setting errMsg when no case book is active and on any exception; a
    ''' COMException also logs out.
    ''' </summary>
    Friend Function SaveCase(ByVal beforeClose As Boolean _
                             , ByVal noForm As Boolean, ByVal askfillNext As Boolean, ByVal tempSave As Boolean, ByRef errMsg As String) As Boolean
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Function
            End If
            Return g_oXlMain.SaveCase(beforeClose, noForm, askfillNext, tempSave, errMsg, False)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes qryList unchanged as one string; runs only while a case book is active.
    ''' </summary>
    Friend Sub ExecQuery(ByVal qryList As String)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.ExecQuery(qryList)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the named tree through the session; runs only while a case book is active.
    ''' </summary>
    Friend Sub PopTree(ByVal treeName As String)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.PopTree(treeName)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    '通过预览生成报告
    Friend Function NewWordReport(ByVal keyValue As String, ByVal buildWay As Integer) As Boolean
        ' The report builders are gated only on login, not on book type, so they run even when no
        ' case book is active.
        Try
            If _bLogined = False Then
                Return False
            End If
            Return g_oXlMain.NewWordReport(keyValue, buildWay)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike NewWordReport, adding a report parameter requires an active case book.
    ''' </summary>
    Friend Sub AddWordParam(ByVal paramName As String, ByVal v As Object)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.AddWordParam(paramName, v)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub
    '通过模版生成报告。
    Friend Function NewReport(ByVal keyValue As String, ByVal closePre As Boolean, ByVal buildWay As Integer) As Boolean
        ' closePre and buildWay are passed unchanged; the gate is login only, as in NewWordReport.
        Try
            If _bLogined = False Then
                Return False
            End If
            Return g_oXlMain.NewReport(keyValue, closePre, buildWay)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' isValue defaults to True and is passed as the third argument; a case book must be active.
    ''' </summary>
    Friend Sub AddInitData(ByVal DestFieldName As String, ByVal SrcField As Object, Optional ByVal isValue As Boolean = True)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.AddInitData(DestFieldName, SrcField, isValue)
            'IsDefaultValue:传入true，是初始值，false就是填报时候的默认值。
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub
    'checkLockWiState
    Friend Function GetLockState() As Boolean
        ' False covers three outcomes: the gate failed, the session reported False, or an
        ' exception occurred.
        Try
            If NeedHookExlEvent_(True) = False Then
                Return False
            End If
            Return g_oXlMain.GetLockState()
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    '获取一个字段的地址。
    Friend Function GetFieldAddress(ByVal fieldname As String, Optional ByRef address As String = "" _
                                    , Optional ByRef r1 As Integer = -1, Optional ByRef c1 As Integer = -1 _
                                    , Optional ByRef r2 As Integer = -1, Optional ByRef c2 As Integer = -1 _
                                    ) As Boolean
        ' Looks up a field's cell range and the index of the sheet it lives on, and fails when the
        ' session fails or reports no sheet (sh <= 0). When the field is on a sheet other than the
        ' active one, that sheet's name and a dot are prefixed: a field at B3 on a sheet named
        ' Data, looked up while another sheet is active, yields Data.B3, in whatever address form
        ' the session returns.
        Try
            If _bLogined = False Then
                Return False
            End If
            Dim sh As Integer = -1
            ' sh starts at -1, so a session call that leaves it unset counts as a failure.
            GetFieldAddress = g_oXlMain.GetFieldAddress(fieldname, address, r1, c1, r2, c2, sh)
            If GetFieldAddress = False OrElse sh <= 0 Then Return False
            ' On a chart sheet TryCast gives Nothing, and the resulting exception ends in the
            ' general catch, which returns False.
            If TryCast(m_oXl.ActiveSheet, Excel.Worksheet).Index <> sh Then
                ' selectionChange 事件可能出发在 Worksheet_Activate事件之前。
                address = TryCast(m_oXl.ActiveWorkbook.Worksheets.Item(sh), Excel.Worksheet).Name & "." & address
            End If
            Return True
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the named update rules through the session, only while a case book is active, and
    ''' returns its result.
    ''' </summary>
    Friend Function ExecUpdate(ByVal URuleNames As String) As Boolean
        Try
            If NeedHookExlEvent_(True) = False Then
                Return False
            End If
            Return g_oXlMain.ExecUpdate(URuleNames)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Row and column insertion share the session's InsertRow call and differ only in the first
    ''' argument, 2 here and 3 in InsertColumn; shIdx, base and num are passed unchanged.
    ''' </summary>
    Friend Sub InsertRow(ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.InsertRow(2, shIdx, base, num)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Column counterpart of InsertRow, passing 3 as the first argument.
    ''' </summary>
    Friend Sub InsertColumn(ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.InsertRow(3, shIdx, base, num)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletion uses DeleteRC with the same pairing as insertion: 2 for rows.
    ''' </summary>
    Friend Sub DeleteRow(ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.DeleteRC(2, shIdx, base, num)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Column counterpart of DeleteRow, passing 3 as the first argument.
    ''' </summary>
    Friend Sub DeleteColumn(ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.DeleteRC(3, shIdx, base, num)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When no user is logged in, Exit Function returns False; an empty fileName is passed on as
    ''' is.
    ''' </summary>
    Friend Function ProtectBook(Optional ByVal fileName As String = "") As Boolean
        Try
            If _bLogined = False Then
                Exit Function
            End If
            Return g_oXlMain.ProtectBook(fileName)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirror of ProtectBook, with the same login gate and the same default empty fileName.
    ''' </summary>
    Friend Function UnProtectBook(Optional ByVal fileName As String = "") As Boolean
        Try
            If _bLogined = False Then
                Exit Function
            End If
            Return g_oXlMain.UnProtectBook(fileName)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' errMsg is filled only by the session; the exception handlers here return False without
    ''' setting it.
    ''' </summary>
    Friend Function returnWi(Optional ByRef errMsg As String = "") As Boolean
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Function
            End If
            Return g_oXlMain.ReturnWi_VBA(errMsg)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' useExcelPrint defaults to False and is passed through; a case book must be active.
    ''' </summary>
    Public Sub PrintReport(Optional ByVal useExcelPrint As Boolean = False)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.PrintReport(useExcelPrint)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Has no login gate. With no session, g_oXlMain is Nothing, the call throws, and the function
    ''' returns its default False with bookType and isReadOnly unchanged.
    ''' </summary>
    Public Function GetState(ByRef bookType As Integer, ByRef isReadOnly As Boolean) As Boolean
        Try
            GetState = g_oXlMain.GetState(bookType, isReadOnly)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Has no gate and no Try, so a missing session or any failure propagates to the caller.
    ''' </summary>
    Public Sub SaveLocal(ByVal path As String)
        g_oXlMain.SaveLocal(path)
    End Sub

    ''' <summary>
    ''' Has no login gate; without a session the resulting exception is swallowed by the general
    ''' catch.
    ''' </summary>
    Friend Sub PastePicFromClipboard()
        Try
            g_oXlMain.PastePicFromClipboard()
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ctrl + v 键 两者 都不行
    ''' [Xl2007默认支持，重写了粘贴快捷键实现，等价于粘贴按钮]
    ''' [Excel2003以及WPS没有正常执行粘贴，需重写粘贴快捷键实现]
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub OnCtrlV()
        ' Runs without a login check; only a COMException logs out, and other failures are
        ' ignored.
        Try
            g_oXlMain.OnCtrlV()
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called only from openTmpClick after rtId has been checked; a COMException here logs out, as
    ''' it does in the caller.
    ''' </summary>
    Private Sub openTmp(ByVal rtId As String, ByVal rtName As String)
        Try
            g_oXlMain.OpenTmp(rtId, rtName)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

#Region "Excepted Those Function Called By Event"

    ''' <summary>
    ''' Paste-values requests from the operator reach the session only while logged in.
    ''' </summary>
    Private Sub m_oOperator_OnPasteVOnly() Handles m_oOperator.OnPasteVOnly
        If _bLogined = False Then
            Exit Sub
        End If
        Try
            g_oXlMain.OnPasteVOnly()
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Undoes outerLogin: it clears the session here and in AppState, drops the login flag so that
    ''' every gated entry point goes quiet, calls RestoreAppAttr, and removes the add-in that
    ''' outerLogin loaded with AddInAdd.
    ''' </summary>
    Private Sub m_oOperator_afterLogout() Handles m_oOperator.afterLogout
        g_oXlMain = Nothing
        AppState.XlMain = Nothing
        _bLogined = False
        m_oOperator.RestoreAppAttr()
        m_oOperator.AddinRemove("ESFunc10", "xla")
    End Sub

    ''' <summary>
    ''' Dispatches a button by its node's onAction attribute. Login, help, about, template, new-case
    ''' and shortcut actions go to their own methods. Anything else, including a node without
    ''' onAction, goes through buttonClick.
    ''' </summary>
    Private Sub m_oOperator_ButtonClick(ByVal Id As String) Handles m_oOperator.ButtonClick
        Try
            Dim node As System.Xml.XmlElement = CustomUIState.getNode(Id)
            If node Is Nothing Then
                Exit Sub
            End If
            Dim onAction As String = "Button_Click"
            If node.Attributes.GetNamedItem("onAction") IsNot Nothing Then
                onAction = node.GetAttribute("onAction")
            End If
            Select Case onAction
                Case "login_Click"
                    login()
                    Exit Sub
                Case "Help_Click"
                    ShowHelp()
                    Exit Sub
                Case "About_Click"
                    ShowAbout()
                    Exit Sub
                Case "openTmp_Click"
                    openTmpClick(Id)
                    Exit Sub
                Case "newCase_Click"
                    newCaseClick(Id)
                    Exit Sub
                Case "shortCut_Click"
                    shortCutClick(Id)
                    Exit Sub
            End Select
            ' If the operator is still in edit mode after ProcInEditMode(True), buttonClick runs
            ' through g_oXlMain.Invoke instead of inline. That branch needs a live session; a
            ' Nothing g_oXlMain ends in the silent catch.
            m_oOperator.ProcInEditMode(True)
            If m_oOperator.InEditMode() Then
                g_oXlMain.Invoke(Sub()
                                     buttonClick(Id)
                                 End Sub, Nothing, False)
            Else
                buttonClick(Id)
            End If
            Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Requires a case book. Errors are shown rather than logged out, because this handler has no
    ''' COMException branch.
    ''' </summary>
    Private Sub m_oApp_SheetActivate(ByVal Sh As Object) _
        Handles m_oApp.SheetActivate
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            ' Only Excel 2013 or later is told the new worksheet index. Every activation then
            ' continues as a selection of the active cell with Opened True, and a chart sheet
            ' stops at that method's worksheet check.
            If g_bEqualOrGreaterExcel2013 AndAlso TypeOf Sh Is Excel.Worksheet Then
                g_oXlMain.OnSheetActivate(CInt(Sh.Index))
            End If
            selectionChangeByOpen(Sh, m_oXl.ActiveCell, True)
        Catch ex As Exception
            ShowError(ex, "JalbeLia AddIn")
        End Try
    End Sub

    ''' <summary>
    ''' Passes the double-clicked range as inclusive bounds: B3:C5 gives r1=3, c1=2, r2=5, c2=3. A
    ''' COMException is ignored here rather than logging out.
    ''' </summary>
    Private Sub m_oApp_SheetBeforeDoubleClick(ByVal Sh As Object,
         ByVal Target As Excel.Range, ByRef Cancel As Boolean) _
         Handles m_oApp.SheetBeforeDoubleClick
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            If TypeOf Sh Is Excel.Worksheet = False Then
                Exit Sub
            End If
            If CustomUIState.BookType = CESEnum_BookType.BkCase Then
                Dim r1, c1, r2, c2 As Integer
                With Target
                    r1 = .Row
                    c1 = .Column
                    r2 = r1 + .Rows.Count - 1
                    c2 = c1 + .Columns.Count - 1
                End With

                ' Alerts stay off while the session handles the double click, and Finally turns
                ' them back on even when the call fails.
                m_oApp.DisplayAlerts = False
                g_oXlMain.SheetBeforeDoubleClick(CType(Sh, Excel.Worksheet).Index _
                            , r1, c1, r2, c2)
            End If
        Catch excep As System.Runtime.InteropServices.COMException

        Catch ex As Exception
            ShowError(ex, "JalbeLia AddIn")
        Finally
            m_oApp.DisplayAlerts = True
        End Try
    End Sub

    ''' <summary>
    ''' Sheet, range and Cancel go to the session as they are. Any exception, COM or not, is
    ''' ignored, so a lost session does not log out here.
    ''' </summary>
    Private Sub m_oApp_SheetBeforeRightClick(ByVal Sh As Object,
                 ByVal Target As Excel.Range, ByRef Cancel As Boolean) _
                 Handles m_oApp.SheetBeforeRightClick
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            g_oXlMain.SheetBeforeRightClick(Sh, Target, Cancel)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Expands the changed range to whole merged areas before forwarding. r1 and c1 come from the
    ''' merge area of the top-left cell, and r2 and c2 from the merge area of the bottom-right cell:
    ''' editing D118 inside merged D118:E118 gives 118,4 to 118,5.
    ''' </summary>
    Private Sub m_oApp_SheetChange(ByVal Sh As Object, ByVal Target As Excel.Range) _
                    Handles m_oApp.SheetChange
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            Dim isSingleCell As Boolean

            Dim r1, c1, r2, c2 As Integer
            Dim mgArea As Excel.Range = CType(Target.Cells(1, 1), Excel.Range).MergeArea
            With mgArea
                r1 = .Row
                c1 = .Column
                mgArea = CType(Target.Cells(Target.Rows.Count, Target.Columns.Count), Excel.Range).MergeArea
                r2 = mgArea.Row + mgArea.Rows.Count - 1
                c2 = mgArea.Column + mgArea.Columns.Count - 1
            End With

            With CType(Sh, Excel.Worksheet)
                ' isSingleCell is True when the first and last cells of the expanded range share
                ' one merge area. The D118:E118 case is single; an unmerged A1:B2 is not, because
                ' $A$1 differs from $B$2. LCase makes the address comparison case-insensitive.
                mgArea = .Range(.Cells(r1, c1), .Cells(r2, c2))
                'Target.Address can't reflect merge cell info, for example target.Address return "$D$118" while target.mergeArea.address return "$D$118:$E:118".
                isSingleCell = (LCase(CType(mgArea.Cells(1, 1), Excel.Range).MergeArea.Address) _
                                 = LCase(CType(mgArea.Cells(mgArea.Rows.Count, mgArea.Columns.Count), Excel.Range).MergeArea.Address))
                g_oXlMain.SheetChange(.Index, r1, c1, r2, c2, isSingleCell)
            End With
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
            ShowError(ex, "JalbeLia AddIn")
        End Try
    End Sub

    ''' <summary>
    ''' Handles only hyperlinks with an empty Address, which are links to a place inside the
    ''' workbook rather than to a file or URL. The cell is taken from the active cell, not from
    ''' Target.
    ''' </summary>
    Private Sub m_oApp_SheetFollowHyperlink(ByVal Sh As Object, ByVal Target As Excel.Hyperlink) Handles m_oApp.SheetFollowHyperlink
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            If Len(Target.Address) > 0 Then
                Exit Sub
            End If

            Dim c, r As Integer 'r, c is the coordinary of link cell.
            With m_oXl.ActiveCell
                r = .Row
                c = .Column
            End With
            m_oApp.DisplayAlerts = False
            Dim oriBook As String = m_oOperator.ActiveWorkbookName
            ' The session call runs through Invoke with the sheet index, row, column and False,
            ' while alerts stay off until the Finally block.
            g_oXlMain.Invoke(Sub()
                                 g_oXlMain.SheetFollowHyperlink(CType(Sh, Excel.Worksheet).Index, r, c, False)
                             End Sub, Nothing, False)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
            ShowError(ex, "JalbeLia AddIn")
        Finally
            m_oApp.DisplayAlerts = True
        End Try
    End Sub

    ''' <summary>
    ''' Uses the loose gate without the case-book requirement, so template books still reach the
    ''' menu updates in selectionChangeByOpen.
    ''' </summary>
    Private Sub m_oApp_SheetSelectionChange(ByVal Sh As Object, ByVal Target As Excel.Range) _
        Handles m_oApp.SheetSelectionChange
        If NeedHookExlEvent_() = False Then Exit Sub
        selectionChangeByOpen(Sh, Target, False)
    End Sub

    ''' <summary>
    ''' Shared by selection change (Opened False) and sheet activation (Opened True). It first
    ''' checks that m_oApp still answers. For template books it updates two field menu items before
    ''' the stricter case-book gate is applied. For case books on worksheets it forwards the
    ''' inclusive bounds and the first cell's Locked value.
    ''' </summary>
    Private Sub selectionChangeByOpen(ByVal sh As Object, ByVal Target As Excel.Range _
                     , ByVal Opened As Boolean)
        Try
            If valid_m_oApp() = False Then Exit Sub
            If CustomUIState.BookType = CESEnum_BookType.BkTmp Then
                Try
                    ' Both field menu items start disabled; reading Target.Name throws when the
                    ' range has no name, and the inner catch keeps that from aborting the rest of
                    ' the method.
                    g_oOperator.CustomUIMenuState(CESEnum_MenuPara.AttachActionFld, False)
                    g_oOperator.CustomUIMenuState(CESEnum_MenuPara.FldProp, False)
                    Dim uname As Excel.Name = CType(Target.Name, Excel.Name)
                    If Not uname.Name.IndexOf("_ESF") Then
                        g_oOperator.CustomUIMenuState(CESEnum_MenuPara.AttachActionFld, True)
                        g_oOperator.CustomUIMenuState(CESEnum_MenuPara.FldProp, True)
                    End If
                Catch ex As Exception

                End Try
                ' Invalidated in every template case, so the ribbon re-queries the state that was
                ' just set.
                g_oOperator.invalidateControl(CESEnum_MenuPara.AttachActionFld)
                g_oOperator.invalidateControl(CESEnum_MenuPara.FldProp)
            End If

            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            If TypeOf sh Is Excel.Worksheet = False Then
                Exit Sub
            End If
            ' Bounds are computed the same way as in the double-click handler: the top-left cell
            ' plus the row and column counts, minus one.
            If CustomUIState.BookType = CESEnum_BookType.BkCase Then
                Dim r1, c1, r2, c2 As Integer
                With Target
                    r1 = .Row
                    c1 = .Column
                    r2 = r1 + .Rows.Count - 1
                    c2 = c1 + .Columns.Count - 1
                End With

                Dim canEdit As Boolean = CBool(CType(Target.Cells(1, 1), Excel.Range).Locked)
                '防止触发事件。防止Rollback时候触发了事件报错。
                m_oApp.DisplayAlerts = False
                g_oXlMain.SelectionChange(CType(sh, Excel.Worksheet).Index _
                    , r1, c1, r2, c2, canEdit, Opened)
            End If
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
            ShowError(ex, "JalbeLia AddIn")
        Finally
            m_oApp.DisplayAlerts = True
        End Try
    End Sub

    ''' <summary>
    ''' Probes the Excel COM object by writing DisplayAlerts twice; a COMException means Excel no
    ''' longer answers, and the caller skips the event. On success DisplayAlerts ends True, whatever
    ''' it was before.
    ''' </summary>
    Private Function valid_m_oApp() As Boolean
        Try
            m_oApp.DisplayAlerts = False
            m_oApp.DisplayAlerts = True
            Return True
        Catch excep As System.Runtime.InteropServices.COMException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Forwards activation with the workbook's full name and name, or two empty strings when Wb is
    ''' Nothing.
    ''' </summary>
    Private Sub m_oApp_WorkbookActivate(ByVal Wb As Excel.Workbook) Handles m_oApp.WorkbookActivate
        If _bLogined = False Then
            Exit Sub
        End If
        If g_oXlMain Is Nothing Then
            Exit Sub
        End If
        Dim SelectCell As Boolean = False
        Try
            ' A selection of every row ($1:$65536 in the smaller grid, $1:$1048576 in the larger)
            ' is narrowed to the first cell for the call and widened back to all cells in Finally;
            ' a failure reading the selection leaves SelectCell False.
            SelectCell = (m_oOperator.selection = "$1:$65536" OrElse m_oOperator.selection = "$1:$1048576")
        Catch ex As Exception
            '当选中行时候解决WorkbookActivate  select()函数时候会产生的循环调用。
        End Try
        If SelectCell Then
            m_oApp.ActiveSheet.Cells(1).select()
        End If
        Try
            Dim fullName As String = ""
            Dim wbName As String = ""
            If Wb IsNot Nothing Then
                fullName = Wb.FullName
                wbName = Wb.Name
            End If
            g_oXlMain.OnWorkbookActivate(fullName, wbName)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
            ShowError(ex, "JalbeLia AddIn")
        Finally
            If SelectCell Then
                m_oApp.ActiveSheet.Cells().select()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Takes over closing for the workbooks that the session tracks. An already-cancelled close, a
    ''' missing session or an untracked file is left to Excel. For a tracked file, Excel's close is
    ''' cancelled: an unsaved book is handed to OnClose through Invoke, and a saved one is closed
    ''' directly through closeBook. Afterwards, if the session no longer tracks the file, the
    ''' matching Excel workbook is closed without saving, and for a non-case book its whole
    ''' containing directory is deleted.
    ''' </summary>
    Private Sub m_oApp_WorkbookBeforeClose(ByVal Wb As Excel.Workbook,
            ByRef Cancel As Boolean) Handles m_oApp.WorkbookBeforeClose
        If Cancel = True Then
            Exit Sub
        End If

        If Wb Is Nothing OrElse _bLogined = False OrElse g_oXlMain Is Nothing Then
            Exit Sub
        End If
        Dim bNotCaseBook As Boolean
        Dim bFileName As String
        Dim bInBooks As Boolean = False
        If _bLogined Then
            Try
                bFileName = Wb.FullName
                bNotCaseBook = g_oXlMain.IsNotCaseBook(Wb.FullName)
                bInBooks = g_oXlMain.FileInBooks(Wb.FullName)
            Catch excep As System.Runtime.InteropServices.COMException
                m_oOperator.logout()
            Catch ex As Exception
            End Try
        End If
        If bInBooks = False Then
            Exit Sub
        End If
        If bInBooks Then
            ' g_bPassClose lets a tracked book close through Excel without the session's handling,
            ' because the handler exits before setting Cancel.
            If g_bPassClose Then
                Exit Sub
            End If
            If m_oXl.ScreenUpdating = False Then
                m_oXl.ScreenUpdating = True
            End If
            ' For a case book, the session first closes its non-modal windows.
            If bNotCaseBook = False Then
                g_oXlMain.CloseNonModalWnd(Wb.FullName)
            End If
            ' From here on, Excel's own close is cancelled, and whether the book actually closes
            ' depends on the session calls below.
            Cancel = True
            If Wb.Saved = False Then
                Try
                    m_oApp.DisplayAlerts = False
                    ' Every branch defers OnClose through Invoke, and most wait 500 ms inside the
                    ' action first; the only one without the wait is Excel 2013 or later with a
                    ' single window when the version check fails.
                    If g_bIsWps Then
                        g_oXlMain.Invoke(Sub()
                                             System.Threading.Thread.Sleep(500)
                                             g_oXlMain.OnClose(Wb.FullName)
                                         End Sub)
                    Else
                        If g_bEqualOrGreaterExcel2013 AndAlso m_oXl.Windows.Count = 1 Then
                            '客户端只存在一个workbook
                            If CBool(ExcelAddin.EqualOrGreaterTheVersion("16.0.16026")) Then
                                g_oXlMain.Invoke(Sub()
                                                     System.Threading.Thread.Sleep(500)
                                                     g_oXlMain.OnClose(Wb.FullName)
                                                 End Sub)
                            Else
                                '16.0.16026之前版本修改workbook.Close()方法，有Bug ，使用close()后在workbookCloseBefore事件中取消保存，workbook直接操作结果是关闭window的行为，导致客户端的所有workbook都关闭了。
                                ' 所以这边异步调用g_oxlmain.OnClose()方法，解决上述问题。
                                g_oXlMain.Invoke(Sub()
                                                     g_oXlMain.OnClose(Wb.FullName)
                                                 End Sub)
                            End If
                        Else
                            g_oXlMain.Invoke(Sub()
                                                 System.Threading.Thread.Sleep(500)
                                                 g_oXlMain.OnClose(Wb.FullName)
                                             End Sub)
                        End If
                    End If
                Catch excep As System.Runtime.InteropServices.COMException
                    m_oOperator.logout()
                Catch ex As Exception
                Finally
                    m_oApp.DisplayAlerts = True
                End Try
            Else
                ' A saved tracked book skips OnClose and goes straight to closeBook, which closes
                ' through the operator and then calls AfterClose.
                closeBook(Wb.FullName)
            End If
            m_oXl.Application.ScreenUpdating = True
            ' bFileName is checked again after the close step, and the cleanup below runs only if
            ' the session has dropped the file.
            bInBooks = g_oXlMain.FileInBooks(bFileName)

            If bInBooks = False Then  'This Code Section is Used To Close The File Relate The Websheet
                Dim bFile As Boolean = False
                Dim bk As Excel.Workbook = Nothing
                For Each bk In m_oApp.Workbooks
                    If bk.FullName = bFileName Then
                        bFile = True
                        Exit For
                    End If
                Next

                If bFile = True Then
                    g_oXlMain.Invoke(Sub()
                                         CType(bk, Excel._Workbook).Close(False)
                                         ' The directory removed is the parent folder of the
                                         ' workbook file, with all its contents; any failure to
                                         ' delete it is ignored.
                                         If bNotCaseBook AndAlso IO.Directory.Exists(Path.GetDirectoryName(bFileName)) Then
                                             Try
                                                 My.Computer.FileSystem.DeleteDirectory(Path.GetDirectoryName(bFileName), FileIO.DeleteDirectoryOption.DeleteAllContents)
                                             Catch ex As Exception

                                             End Try
                                         End If
                                     End Sub)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes through the operator first, passing noSave (True by default) and closed ByRef, and
    ''' then notifies the session with AfterClose; a COMException from AfterClose logs out.
    ''' </summary>
    Private Sub closeBook(ByVal fileName As String, Optional ByVal noSave As Boolean = True, Optional ByRef closed As Boolean = False)
        m_oOperator.CloseBook(noSave, closed, "") 'AddinName

        Try
            g_oXlMain.AfterClose(fileName)
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Print checks run in order: the case-book gate, the operator's pass-through flag, the UI
    ''' print permission, and then the session's print-count limit. The first check that fails sets
    ''' Cancel and shows a resource message. Only when all of them pass is AfterPrint called, before
    ''' Excel prints.
    ''' </summary>
    Private Sub m_oApp_WorkbookBeforePrint(ByVal Wb As Excel.Workbook, ByRef Cancel As Boolean) _
        Handles m_oApp.WorkbookBeforePrint
        '定制模版不管打印权限的打印。自动打印时候会触发这个事件 会屏蔽掉打印按钮的。所以加这句代码。
        '另外，这个事件的Cancel取消的作用是只是打印的作用，预览打印(Print Preview)可以预览报表(不能重写preview按钮和size按钮无法取消)
        Try
            If NeedHookExlEvent_(True) = False Then
                Exit Sub
            End If
            If m_oOperator.IsPassEvent Then
                Exit Sub
            End If
            Dim bPrintable As Boolean = CustomUIState.PrintEnabled
            If Not bPrintable Then
                Cancel = True
                ShowError(ResourceExternal.LoadResString("R24549"), "JalbeLia AddIn")
                Exit Sub
            End If
            '客户端工具栏的打印报表控制次数。
            If g_oXlMain.CheckPrintTimes() = False Then
                Cancel = True
                ShowError(ResourceExternal.LoadResString("R27731", "已经超过了打印次数的限制。"), "JalbeLia AddIn")
                Exit Sub
            End If
            g_oXlMain.AfterPrint()
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Uses the loose gate, so every logged-in book type reaches OnSave unless one of the case-book
    ''' rules below applies.
    ''' </summary>
    Private Sub m_oApp_WorkbookBeforeSave(ByVal Wb As Excel.Workbook _
                    , ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean) _
                    Handles m_oApp.WorkbookBeforeSave
        '   参数含义：
        '    Cancel
        '    描述：是一个Boolean 值， true 指示在事件处理程序结束时将取消保存操作。
        '    SaveAsUI
        '    描述：是一个Boolean 值， 获取以否另存为的方式保存。，
        '    true对话框显示执行另存为。这位SaveCopyAs 除外(值始终为 false)
        Try
            If NeedHookExlEvent_() = False Then
                Exit Sub
            End If
            ' A save that another handler has already cancelled is left alone.
            If Cancel = True Then
                Exit Sub
            End If
            If Wb Is Nothing Then
                Exit Sub
            End If
            If SaveAsUI AndAlso g_bEqualOrGreaterExcel2013 AndAlso CustomUIState.BookType = CESEnum_BookType.BkCase Then
                '数据库设置报表可以另存为新的数据库文件，禁用另存为 ui 在新数据库中文件打开时候 Rollback不起作用导致报表文件关闭不掉，导致
                '新的数据库文件删除不掉，转移失败。
                Cancel = True
                Exit Sub
            End If
            m_oApp.DisplayAlerts = False
            ' Before Excel 2013, a case book's native save is cancelled in advance, so OnSave
            ' receives Cancel already True; other book types reach OnSave with Cancel False.
            If Not g_bEqualOrGreaterExcel2013 AndAlso CustomUIState.BookType = CESEnum_BookType.BkCase Then
                Cancel = True
            End If
            g_oXlMain.OnSave(Wb.FullName, Cancel)
            '   Saveas 时候, 你另存为可以选择文件格式，有些文件格式可能会重写workbook.save方法，如果用户没点击确认另存为窗体中的确定按钮
            '   的话，取消重写的save方法，需要追加此行代码。
            If Cancel Then m_oXl.Application.ScreenUpdating = True
        Catch excep As System.Runtime.InteropServices.COMException
            m_oOperator.logout()
        Catch ex As Exception
            ShowError(ex, "JalbeLia AddIn")
        Finally
            m_oApp.DisplayAlerts = True
        End Try
    End Sub

#End Region
#Region "Private Methods"

    ''' <summary>
    ''' Loose gate: a user is logged in and the book type is positive.
    ''' </summary>
    Private Function NeedHookExlEvent_() As Boolean
        NeedHookExlEvent_ = NeedHookExlEvent_(False)
    End Function

    ''' <summary>
    ''' Returns True only when a user is logged in, BookType is positive and, when hookOnlyOnCase is
    ''' set, BookType is the case type. Exit Function yields False, and so does any exception thrown
    ''' while reading the state. A positive book type other than BkCase therefore passes only the
    ''' loose form.
    ''' </summary>
    Private Function NeedHookExlEvent_(ByVal hookOnlyOnCase As Boolean) As Boolean
        Try
            If _bLogined = False OrElse CustomUIState.BookType <= 0 _
                    OrElse (hookOnlyOnCase AndAlso CustomUIState.BookType <> CESEnum_BookType.BkCase) Then
                Exit Function
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Brings a window back to the front after a click moved focus away. DoEvents first lets
    ''' pending messages run, and a minimized window is restored. Making the window topmost and then
    ''' non-topmost raises it above other windows without leaving it pinned. The result of
    ''' SetForegroundWindow is ignored.
    ''' </summary>
    Private Sub ActiveProcByHwnd(ByVal hwnd As Integer)
        System.Windows.Forms.Application.DoEvents()
        Dim iStyle As Integer = NativeMethods.GetWindowLong(New IntPtr(hwnd), -16) 'GWL_STYLE
        If (iStyle And &H20000000) = &H20000000 Then 'WS_MINIMIZE
            NativeMethods.ShowWindow(New IntPtr(hwnd), NativeMethods.ShowWindowCommands.Restore)
        End If
        '相当于调用WPFDNet中StartUp类的SetTopMostWin方法达到在最上面的效果
        'HWND_TOPMOST, SWP_NOMOVE Or SWP_NOSIZE
        NativeMethods.SetWindowPos(New IntPtr(hwnd), New IntPtr(-1), 0, 0, 0, 0, 3UI)
        'HWND_NOTOPMOST, SWP_NOMOVE Or SWP_NOSIZE
        NativeMethods.SetWindowPos(New IntPtr(hwnd), New IntPtr(-2), 0, 0, 0, 0, 3UI)
        If NativeMethods.SetForegroundWindow(New IntPtr(hwnd)) = False Then
            'no foreground
        End If
    End Sub

    ''' <summary>
    ''' Wraps a value in double quotes following the usual Windows command-line parsing rules, so
    ''' the client receives it as one argument. Backslashes are counted and doubled only when they
    ''' come before a quote or the closing quote. For example, a"b becomes "a\"b", C:\dir\ becomes
    ''' "C:\dir\\", a\b becomes "a\b", and Nothing becomes "".
    ''' </summary>
    Private Shared Function QuoteArg(ByVal value As String) As String
        If value Is Nothing Then value = ""
        Dim sb As New System.Text.StringBuilder("""")
        Dim slashes As Integer = 0
        For Each ch As Char In value
            If ch = "\"c Then
                slashes += 1
            ElseIf ch = """"c Then
                ' A quote after n backslashes needs 2n+1 of them: the 2n yield n literal
                ' backslashes and the last escapes the quote, so \" in the input becomes \\\".
                sb.Append("\"c, slashes * 2 + 1)
                slashes = 0
                sb.Append(ch)
            Else
                sb.Append("\"c, slashes)
                slashes = 0
                sb.Append(ch)
            End If
        Next
        ' Trailing backslashes are doubled so that they do not escape the closing quote.
        sb.Append("\"c, slashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function


#End Region

    '通过esclient11 desktop 客户端激活表单控件的Macro宏事件，jalbelia 的操作函数对应是激活按钮的按钮单击事件。
    Friend Sub FormControlEvent(ByVal sheetId As Integer, ByVal shapeName As String)
        ' Forwards a form control's macro trigger by sheet index and shape name, with no login
        ' gate; every exception, including one caused by a missing session, is swallowed.
        Try
            g_oXlMain.FormControlEvent(sheetId, shapeName)
        Catch ex As Exception

        End Try
    End Sub


    '通过esclient11 desktop 客户端激活shape的Macro宏事件，jalbelia 的操作函数对应是激活shape的按钮单击事件。
    Friend Sub ShapeAction(ByVal sheetId As Integer, ByVal shapeName As String)
        ' Shape counterpart of FormControlEvent, with the same lack of a gate and the same
        ' swallowing of every exception.
        Try
            g_oXlMain.ShapeAction(sheetId, shapeName)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Holder for the values that outerLogin reads from the client's JSON. outerLogin overwrites
    ''' all eight fields, so these initial values apply only to an instance used without that step.
    ''' </summary>
    Public Class InitParams
        Public conn As CESTypeConnState
        Public cmdxml As String = ""
        Public xlhost As Integer = 1
        Public xlformat As Integer = 0
        Public appPath As String = ""
        Public scax As String = ""
        Public ES2011useDpi As Boolean = False
        Public ES2011fDpi As Single = 1
    End Class
End Class
