Imports System.Threading

''' <summary>
''' The facade as the add-in holds it (026's ESXlMain, g_oXlMain): created by the add-in's outerLogin with the desktop
''' client's events object, started by Init with the signed-in user's connection and the add-in's operator, and called by
''' ConnectBase and JalbeLiaOperator. Each member is written from those callers, on the facade's books and the core.
''' </summary>
Partial Public Class CveltaVia
    Private m_bMoveDirect As Boolean = True
    Private m_bStatusBar As Boolean = True
    Private m_bHideEditBox As Boolean
    Private m_sAppPath As String
    Private m_hWordParams As New Dictionary(Of String, Object)

    ''' <summary>The facade of a signed-in client: clientEvent is the desktop client's events object (outerLogin's).</summary>
    Public Sub New(ByVal clientEvent As Object)
        Me.New()
        m_ClientEvent = clientEvent
    End Sub

    ''' <summary>The host's thread's context, set by the add-in after the login; Invoke posts to it.</summary>
    Public Property SyncContext As SynchronizationContext

    ''' <summary>Starts the facade on the signed-in user's connection: the session manager, the user, the global rights and
    ''' the home's settings, the host's kind and file format, the login's command XML and the add-in's operator
    ''' (g_oOperator).</summary>
    Public Sub Init(ByVal conn As CESTypeConnState, ByVal cmdXml As String, ByVal scax As String, ByVal xlHost As Integer,
                    ByVal xlFormat As Integer, ByVal appPath As String, ByVal useDpi As Boolean, ByVal fDpi As Single,
                    ByVal oOperator As Object)
        g_newConnState = conn
        g_oOperator = oOperator
        g_sCmdLoginActionXml = cmdXml
        m_sAppPath = appPath
        AppInstance.Host = xlHost
        AppInstance.XlFileFormat = xlFormat
        g_oEMnew = New cESM()
        g_oEMnew.Connect(conn, "", "")
        Dim repo As New ESUserRepo()
        repo.Connect(conn, "", "")
        goUser = repo.GetOne(conn.loginInfo.userId, withSysRole:=True)
        Dim safe As New ESGlobalSafeRepo()
        safe.Connect(conn, "", "")
        g_oAclRule = safe.GetAclRule()
        Dim home As New ESHomeRepo()
        home.Connect(conn, "", "")
        g_oHome = home.GetOne(True, True)
    End Sub

    ''' <summary>Runs callback with state on the host's thread (SyncContext when the add-in set it), waiting or not.</summary>
    Public Sub Invoke(callback As SendOrPostCallback, Optional state As Object = Nothing, Optional wait As Boolean = False)
        If SyncContext Is Nothing OrElse SyncContext Is SynchronizationContext.Current Then
            callback(state)
        ElseIf wait Then
            SyncContext.Send(callback, state)
        Else
            SyncContext.Post(callback, state)
        End If
    End Sub

#Region "The login's state"
    Public ReadOnly Property Server As String
        Get
            Return g_newConnState.server
        End Get
    End Property

    Public ReadOnly Property Port As Integer
        Get
            Return g_newConnState.port
        End Get
    End Property

    Public ReadOnly Property DB As String
        Get
            Return g_newConnState.db
        End Get
    End Property

    Public ReadOnly Property UserLogin As String
        Get
            Return g_newConnState.loginInfo.userLogin
        End Get
    End Property

    ''' <summary>The session's server is this machine (checkUserLogin then leaves the server's name aside).</summary>
    Public ReadOnly Property IsLocalHost As Boolean
        Get
            Dim s As String = LCase(Server)
            Return s = "" OrElse s = "localhost" OrElse s = "127.0.0.1" OrElse s = "." OrElse s = LCase(Environment.MachineName)
        End Get
    End Property

    ''' <summary>The user may design templates (the ribbon's design commands).</summary>
    Public ReadOnly Property IsDesigner As Boolean
        Get
            Return g_newConnState.loginInfo.isDesigner
        End Get
    End Property

    ''' <summary>The ribbon's tab shows once signed in.</summary>
    Public ReadOnly Property TabVisible As Boolean
        Get
            Return g_newConnState.loginInfo.loginOk OrElse g_newConnState.loginInfo.userId <> 0
        End Get
    End Property

    ''' <summary>The host's macro and protection commands are locked for a user who is no designer.</summary>
    Public ReadOnly Property Security As Boolean
        Get
            Return Not IsDesigner
        End Get
    End Property

    ''' <summary>The user's recent templates to fill, "rtId=name,…" (the ribbon's new-case menu).</summary>
    Public ReadOnly Property TmpLists As String
        Get
            Return If(goUser Is Nothing, "", goUser.RecentFillTmps)
        End Get
    End Property

    ''' <summary>The user's recently designed templates (the ribbon's open-template menu).</summary>
    Public ReadOnly Property CaseLists As String
        Get
            Return If(goUser Is Nothing, "", goUser.RecentDgnTmps)
        End Get
    End Property

    ''' <summary>The shortcuts' menu: the same recent templates to fill.</summary>
    Public ReadOnly Property ShortCutLists As String
        Get
            Return TmpLists
        End Get
    End Property

    ''' <summary>The host's settings the add-in keeps while signed in (SetAppAttr): Enter moves the selection, the status
    ''' bar shows, the formula bar shows.</summary>
    Public ReadOnly Property MoveDirect As Boolean
        Get
            Return m_bMoveDirect
        End Get
    End Property

    Public ReadOnly Property StatusBar As Boolean
        Get
            Return m_bStatusBar
        End Get
    End Property

    Public ReadOnly Property HideEditBox As Boolean
        Get
            Return m_bHideEditBox
        End Get
    End Property

    ''' <summary>A dialog of the facade is open.</summary>
    Public ReadOnly Property HasShowDialog As Boolean
        Get
            Return m_bShowDialog
        End Get
    End Property

    ''' <summary>The books the facade keeps open.</summary>
    Public ReadOnly Property EsBookCount As Integer
        Get
            Return m_oBooks.Count
        End Get
    End Property

    ''' <summary>A book of the facade's is open.</summary>
    Public ReadOnly Property CheckBookOpen As Boolean
        Get
            Return m_oBooks.Count > 0
        End Get
    End Property

    ''' <summary>The active book is locked (read-only) for its work item.</summary>
    Public Function GetLockState() As Boolean
        Dim bookType As Integer, isReadOnly As Boolean
        Return GetState(bookType, isReadOnly) AndAlso isReadOnly
    End Function

    ''' <summary>The session is gone (the desktop client asks the add-in to sign in again).</summary>
    Public Shared Sub ReLogin()
        g_oOperator?.logout()
    End Sub
#End Region

#Region "The ribbon's commands"
    ''' <summary>A command of the ribbon (its MenuPara) on the active book.</summary>
    Public Sub ButonClick(ByVal menuPara As CESEnum_MenuPara, Optional ByVal tmpName As String = "", Optional ByVal nodeType As Integer = 0)
        Select Case menuPara
            Case CESEnum_MenuPara.ApplyRule : Rule_Apply()
            Case CESEnum_MenuPara.BatchPrintCase : CasePrint_Custom_(True)
            Case CESEnum_MenuPara.CaseSave : CaseSave_(False)
            Case CESEnum_MenuPara.FillTempSave : CaseSave_(False, True, True)
            Case CESEnum_MenuPara.CaseSaveAs : CaseSaveAs()
            Case CESEnum_MenuPara.FillDate : CasePopDate_()
            Case CESEnum_MenuPara.FillDropDown : CasePopList_()
            Case CESEnum_MenuPara.FillPopup : CasePopStd_()
            Case CESEnum_MenuPara.FillInsRow : InsertRC(CESEnum_TabStyle.byRow)
            Case CESEnum_MenuPara.FillInsColumn : InsertRC(CESEnum_TabStyle.byCol)
            Case CESEnum_MenuPara.FillDelRow : DeleteRC(CESEnum_TabStyle.byRow)
            Case CESEnum_MenuPara.FillDelColumn : DeleteRC(CESEnum_TabStyle.byCol)
            Case CESEnum_MenuPara.FillLink : CaseAddLink_()
            Case CESEnum_MenuPara.FillLinkSaveAs : CaseLinkSaveAs()
            Case CESEnum_MenuPara.FillMerge : FillMerge()
            Case CESEnum_MenuPara.FillUnMerge : FillUnMerge()
            Case CESEnum_MenuPara.FillNextPage : NextPage()
            Case CESEnum_MenuPara.FillPrevPage : PrevPage()
            Case CESEnum_MenuPara.FillPicture : CaseAddPic_()
            Case CESEnum_MenuPara.FillPrint : CasePrint()
            Case CESEnum_MenuPara.FillRelatedDocs : CaseRelaDocs()
            Case CESEnum_MenuPara.FillUntreadWI : ReturnWi()
            Case CESEnum_MenuPara.GatherFingerprint : GatherFpTmp()
            Case CESEnum_MenuPara.RulesCheck : ShowRules()
            Case CESEnum_MenuPara.ShowPic : ShowPic()
            Case CESEnum_MenuPara.SaveLocal : SaveLocal(AppInstance.XlFileFormat)
        End Select
    End Sub

    ''' <summary>A new case of the template rtId, from the ribbon (recent: the recent-templates menu was clicked).</summary>
    Public Sub NewCase(ByVal rtId As String, ByVal rtName As String, ByVal recent As Boolean)
        NewCase(rtId, rtName, False, "", False, False, "", Nothing, -1, recent)
    End Sub

    ''' <summary>Opens the template rtId for design.</summary>
    Public Sub OpenTmp(ByVal rtId As String, ByVal rtName As String)
        TmpOpen_(rtId, rtName)
    End Sub

    ''' <summary>Saves the active case (ConnectBase.SaveCase, JalbeLiaOperator.SaveCase); errMsg gets the failure.</summary>
    Public Function SaveCase(ByVal beforeClose As Boolean, ByVal noForm As Boolean, ByVal askfillNext As Boolean,
                             ByVal tempSave As Boolean, ByRef errMsg As String, ByVal resave As Boolean) As Boolean
        Try
            Return CaseSave_(beforeClose, Not noForm, tempSave, askfillNext, resave)
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>A copy of the active case as a new case.</summary>
    Public Sub CaseCopyNew(ByVal asNew As Boolean)
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        CaseNextNew_(CType(m_oActBook, XlCaseBook).RcId)
    End Sub

    ''' <summary>Saves the active book as a local file (path: its folder, or the file).</summary>
    Public Sub SaveLocal(ByVal path As String)
        Dim saved As String = SaveLocal(AppInstance.XlFileFormat)
        If String.IsNullOrEmpty(saved) OrElse String.IsNullOrEmpty(path) Then Exit Sub
        Dim dest As String = If(IO.Directory.Exists(path), IO.Path.Combine(path, IO.Path.GetFileName(saved)), path)
        If Not String.Equals(dest, saved, StringComparison.OrdinalIgnoreCase) Then IO.File.Copy(saved, dest, True)
    End Sub

    ''' <summary>Inserts or deletes rows (2) or columns (3) of the active case's table at base.</summary>
    Public Sub InsertRow(ByVal rcFlag As Integer, ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        CType(m_oActBook, XlCaseBook).InsertRow(CType(rcFlag, CESEnum_TabStyle), shIdx, base, num)
    End Sub

    Public Sub DeleteRC(ByVal rcFlag As Integer, ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        CType(m_oActBook, XlCaseBook).DeleteRC(CType(rcFlag, CESEnum_TabStyle), base, num, Nothing, shIdx)
    End Sub

    ''' <summary>Returns the active work item (the macro's ReturnWi); errMsg gets the failure.</summary>
    Public Function ReturnWi_VBA(ByRef errMsg As String) As Boolean
        Try
            ReturnWi()
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Opens the active case's pop-up list (tree) of the standard treeName.</summary>
    Public Sub PopTree(ByVal treeName As String)
        CasePopTree_(treeName)
    End Sub

    ''' <summary>The print count is checked on print (CanPrint).</summary>
    Public Function CheckPrintTimes() As Boolean
        Return CanPrint()
    End Function

    ''' <summary>Runs the active case's query rules named in qryList (comma-separated).</summary>
    Public Sub ExecQuery(ByVal qryList As String)
        ExecUpdate(qryList)
    End Sub

    ''' <summary>A database procedure through the session manager (execType 0: run; 1: a query, its rows in rs).</summary>
    Public Function ExecProcedure(ByVal procName As String, ByRef rs As Object, ByRef errMsg As String, ByVal execType As Integer,
                                  ByVal args() As Object) As Boolean
        Dim r As IESRecordset = Nothing
        If Not g_oEMnew.ExecProcedure(procName, execType, r, If(args, New Object() {})) Then
            errMsg = g_oEMnew.ErrDescription
            Return False
        End If
        rs = r
        Return True
    End Function

    ''' <summary>A database function's value: "select funcName(args)", the arguments as parameters.</summary>
    Public Function GetByDBFunction(ByVal funcName As String, ByRef rs As Object, ByRef errMsg As String, ByVal args() As Object) As Boolean
        Try
            Dim n As Integer = If(args Is Nothing, 0, args.Length)
            Dim ps As New cESParams
            Dim marks As New List(Of String)
            For i As Integer = 0 To n - 1
                ps.InitParam(i, "p" & i, ESDataTypes.String, 1)
                ps.SetText(i, "p" & i, CStr(args(i)))
                marks.Add("?")
            Next
            rs = DBHelper.CreateDba(g_newConnState).ExecQuery("select " & funcName & "(" & String.Join(",", marks) & ")", If(n = 0, Nothing, ps))
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>A Word report's parameter (NewWordReport reads them).</summary>
    Public Sub AddWordParam(ByVal paramName As String, ByVal v As Object)
        m_hWordParams(paramName) = v
    End Sub

    ''' <summary>The close of the host: the facade closes its books.</summary>
    Public Sub CloseExcel()
        RemoveBooks()
    End Sub

    ''' <summary>The add-in is unloaded: the facade lets its books and the session go.</summary>
    Public Sub OnDisconnect()
        Disconnect()
    End Sub

    ''' <summary>Values pasted as values only: the active case takes them as a change of the selection.</summary>
    Public Sub OnPasteVOnly()
        OnCtrlV()
    End Sub

    ''' <summary>A paste into the active case: the pasted cells are handled as changed.</summary>
    Public Sub OnCtrlV()
        Dim sel As Object = g_oOperator.selection
        If m_oActBook Is Nothing OrElse sel Is Nothing Then Exit Sub
        Dim sheetId, r1, c1, r2, c2 As Integer
        g_oOperator.activeSelection(sheetId, r1, c1, r2, c2)
        SheetChange(sheetId, r1, c1, r2, c2, r1 = r2 AndAlso c1 = c2)
    End Sub

    ''' <summary>The facade's window that stays open beside the books (its waiting message) goes when a book closes.</summary>
    Public Sub CloseNonModalWnd(ByVal fileName As String)
        EndShowMsg()
    End Sub

    ''' <summary>The add-in's own context menu stands in the host's: the host's stays as it is.</summary>
    Public Sub SheetBeforeRightClick(ByVal sh As Object, ByVal target As Object, ByRef cancel As Boolean)
    End Sub
#End Region
#Region "Macros and the desktop client"
    ''' <summary>A field's cells in the active book, by "table.field" or the field's name: address ("$A$1:$B$2"), rows,
    ''' columns and sheet.</summary>
    Public Function GetFieldAddress(ByVal fieldName As String, ByRef address As String, ByRef r1 As Integer, ByRef c1 As Integer,
                                    ByRef r2 As Integer, ByRef c2 As Integer, ByRef sh As Integer) As Boolean
        If m_oActBook Is Nothing OrElse m_oActBook.Tables Is Nothing Then Return False
        Dim parts() As String = fieldName.Split("."c)
        For Each t As ESRtTable In m_oActBook.Tables
            If parts.Length > 1 AndAlso t.Name <> parts(0) Then Continue For
            For Each f As ESRtField In t.Fields
                If f.Name <> parts(parts.Length - 1) Then Continue For
                r1 = f.Rf : r2 = f.Rt : c1 = f.Cf : c2 = f.Ct : sh = f.SheetId
                address = "$" & ColName(c1) & "$" & r1 & ":$" & ColName(c2) & "$" & r2
                Return True
            Next
        Next
        Return False
    End Function

    Private Shared Function ColName(ByVal c As Integer) As String
        Dim s As String = ""
        While c > 0
            s = Chr(65 + (c - 1) Mod 26) & s
            c = (c - 1) \ 26
        End While
        Return s
    End Function

    ''' <summary>The field's name at the cells r1:c1-r2:c2 of sheet sheetName of the open template bookName ("" when none).</summary>
    Public Function GetTmpFldNameByRng(ByVal bookName As String, ByVal sheetName As String, ByVal r1 As Integer, ByVal c1 As Integer,
                                       ByVal r2 As Integer, ByVal c2 As Integer) As String
        If Not m_oBooks.Exists(bookName) Then Return ""
        Dim bk As XlBook = m_oBooks.Item(bookName)
        Dim sheetId As Integer = g_oOperator.GetSheetId(sheetName)
        For Each t As ESRtTable In bk.Tables
            For Each f As ESRtField In t.Fields
                If f.SheetId = sheetId AndAlso f.Rf <= r1 AndAlso r2 <= f.Rt AndAlso f.Cf <= c1 AndAlso c2 <= f.Ct Then Return t.Name & "." & f.Name
            Next
        Next
        Return ""
    End Function

    ''' <summary>The file name of the open book of the template rtId ("" when none is open).</summary>
    Public Function TmpIsOpen(ByVal rtId As String) As String
        For Each bk As XlBook In m_oBooks
            If bk.RtId = rtId Then Return bk.FileName
        Next
        Return ""
    End Function

    ''' <summary>Activates the open book of the template rtId.</summary>
    Public Sub SetActivateBookByRtId(ByVal rtId As String)
        Dim fileName As String = TmpIsOpen(rtId)
        If fileName <> "" Then g_oOperator.setActivateWorkBook(fileName)
    End Sub

    ''' <summary>The client's global variables after a change (the dialogs read them).</summary>
    Public Sub UpdateGlobalVariable()
        CMControl.UpdateGlobalVariable()
    End Sub

    ''' <summary>The cell selector: the address picked on the host.</summary>
    Public Sub OpenCellSelector(ByRef address As String)
        g_oOperator.OpenCellSelector(address)
    End Sub

    Public Sub OpenCellSelector(ByRef address As String, ByRef activeBookName As String)
        OpenCellSelector(address)
        activeBookName = g_oOperator.ActiveWorkbookName
    End Sub

    ''' <summary>A sheet of rows written to a spreadsheet file (the client's export).</summary>
    Public Sub ExportExl2(ByVal fileName As String, ByVal shName As String, ByVal iSheet As Integer, ByVal data As Object, ByVal iStartRowIndex As Integer)
        ExportExl(fileName, shName, iSheet, New ArrayList(CType(data, ICollection)), iStartRowIndex)
    End Sub

    ''' <summary>The values the login's command XML (its datas node) gives the active case's fields: each child names a field
    ''' (its "name" attribute) and holds the value.</summary>
    Public Sub FillDataByCmdLogin(ByVal datasNode As String)
        If String.IsNullOrEmpty(datasNode) Then Exit Sub
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(datasNode)
        For Each n As Xml.XmlElement In doc.DocumentElement.ChildNodes
            AddInitData(n.GetAttribute("name"), n.InnerText, True)
        Next
    End Sub

    ''' <summary>A form control's or a shape's macro (the desktop client hands it on): the shape's click actions.</summary>
    Public Sub FormControlEvent(ByVal sheetId As Integer, ByVal shapeName As String)
        ShapeAction(sheetId, shapeName)
    End Sub

    ''' <summary>The click actions that the active book's template gives the shape shapeName of sheet sheetId (its
    ''' enabled actions, cTmpActionRepo), in their order: a new case of the target template, the book's close, a rule, the
    ''' save, the print, an operation group.</summary>
    Public Sub ShapeAction(ByVal sheetId As Integer, ByVal shapeName As String)
        If m_oActBook Is Nothing Then Exit Sub
        Dim repo As New cTmpActionRepo
        repo.Connect(g_newConnState, "", "")
        Dim acts As List(Of TmpAction) = repo.GetList(m_oActBook.RtId, True)
        If acts Is Nothing Then Exit Sub
        For Each act As TmpAction In acts
            If act.ObjType <> CESEnum_TmpActObjType.Shape OrElse act.Trigger <> CESEnum_TmpActTrigger.Click Then Continue For
            If act.ObjName <> shapeName AndAlso CStr(act.ObjId) <> shapeName Then Continue For
            Select Case act.Type
                Case CESEnum_TmpActType.NewCase : NewCase(act.Target, "", False)
                Case CESEnum_TmpActType.Close : CloseBook(m_oActBook.FullName, False)
                Case CESEnum_TmpActType.Rule : RuleCutApply(act.Target, "", "0")
                Case CESEnum_TmpActType.Save : CaseSave_(False)
                Case CESEnum_TmpActType.Print : CasePrint()
                Case CESEnum_TmpActType.OpGrp : OpGrpApply(act.Target)
            End Select
        Next
    End Sub
#End Region

#Region "The file server (the user's disks)"
    Private Function Nfs() As ClESNfs.NFS_Cmd
        NFSCmd.GetNFSCmd(g_newConnState)
        Return NFSCmd.g_oNFSCmd
    End Function

    Public Function NFS_listRemoteDir(ByVal readable As Boolean, ByVal writeable As Boolean, ByRef errInfo As String) As String
        Dim n = Nfs()
        Dim s As String = n.ListDisk(Server, Port, UserLogin, "")
        errInfo = n.ErrDesc
        Return s
    End Function

    Public Function NFS_uploadFolder(ByVal localFolder As String, ByVal remoteFolder As String, ByRef errInfo As String) As Boolean
        Dim n = Nfs(), index As Integer
        NFS_uploadFolder = n.UploadFolder(Server, Port, UserLogin, "", localFolder, remoteFolder, False, 0, index)
        errInfo = n.ErrDesc
    End Function

    Public Function NFS_uploadFile(ByVal localFile As String, ByVal remoteFolder As String, ByRef errInfo As String) As Boolean
        Dim n = Nfs()
        NFS_uploadFile = n.Upload(Server, Port, UserLogin, "", localFile, remoteFolder.TrimEnd("\"c, "/"c) & "\" & IO.Path.GetFileName(localFile), False)
        errInfo = n.ErrDesc
    End Function

    Public Function NFS_downloadFolder(ByVal remoteFolder As String, ByVal localFolder As String, ByRef errInfo As String) As Boolean
        Dim n = Nfs(), index As Integer
        NFS_downloadFolder = n.DownloadFolder(Server, Port, UserLogin, "", remoteFolder, localFolder, False, 0, index)
        errInfo = n.ErrDesc
    End Function

    Public Function NFS_downloadFile(ByVal remoteFileSpec As String, ByVal localFolder As String, ByVal newFileName As String, ByRef errInfo As String) As Boolean
        Dim n = Nfs()
        Dim name As String = If(String.IsNullOrEmpty(newFileName), IO.Path.GetFileName(remoteFileSpec.Replace("\"c, "/"c)), newFileName)
        NFS_downloadFile = n.Download(Server, Port, UserLogin, "", remoteFileSpec, localFolder, name, False)
        errInfo = n.ErrDesc
    End Function

    Public Function NFS_createRemoteFolder(ByVal remoteFolder As String, ByRef errInfo As String) As Boolean
        Dim n = Nfs()
        NFS_createRemoteFolder = n.Mk(Server, Port, UserLogin, "", remoteFolder, True)
        errInfo = n.ErrDesc
    End Function
#End Region

#Region "Reports, operation groups, the assistant"
    ''' <summary>Runs the operation group grpId of the active case: its rules in their order, then, for a group that
    ''' submits (RunType 2), the case's save.</summary>
    Public Sub OpGrpApply(ByVal grpId As String)
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkCase Then Exit Sub
        Dim repo As New cTmpOpGroupRepo
        repo.Connect(g_newConnState, "", "")
        Dim grp As cTmpOpGroup = repo.GetOne(CInt(grpId))
        If grp Is Nothing Then Exit Sub
        For Each r As cTmpOpGroupRule In grp.Rules.OrderBy(Function(x) x.OrdNo)
            RuleCutApply(r.RuleId, grp.OpGroupName, CStr(r.RuleType))
        Next
        If grp.RunType = 2 Then CaseSave_(False)
    End Sub

    ''' <summary>A new report of the report template keyValue (closePre: the active book closes first).</summary>
    Public Function NewReport(ByVal keyValue As String, ByVal closePre As Boolean, ByVal buildWay As Integer) As Boolean
        If closePre AndAlso m_oActBook IsNot Nothing Then CloseBook(m_oActBook.FullName)
        NewCase(keyValue, "", False)
        Return True
    End Function

    ''' <summary>A new report of the template keyValue filled with the parameters AddWordParam gave.</summary>
    Public Function NewWordReport(ByVal keyValue As String, ByVal buildWay As Integer) As Boolean
        For Each p As KeyValuePair(Of String, Object) In m_hWordParams
            AddInitData(p.Key, p.Value, True)
        Next
        m_hWordParams.Clear()
        NewCase(keyValue, "", False)
        Return True
    End Function

    ''' <summary>The assistant's window, which the desktop client shows (as it shows the rules).</summary>
    Public Sub ShowAiDlg()
        m_ClientEvent.ShowAi()
    End Sub
#End Region
End Class
