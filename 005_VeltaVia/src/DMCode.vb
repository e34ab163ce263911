' Finds, downloads, opens and checks in documents from a document-management store, and holds
' small helpers for tree icons, menu flags and node or folder data. Opening runs OpenDoc, then
' DocGetLocalPath (fetch the record and, when needed, download it and the documents it depends on
' into the work directory), then DocOpenFile and DocGetCaxDocType, which pick how to launch the
' file. DmController records failures in m_oErr rather than throwing, and callers read them
' through Err. Option Compare Text makes the = and <> string comparisons in this file ignore case,
' but not String.Contains, which stays case-sensitive.
Option Compare Text

Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESDm
Imports Ocx11
Imports CLDBCommon
Imports ESCommonCtrlAppBase

Public Class DmControl

#Region "Public Method"

#Region "Repository Prop"
    ''' <summary>
    ''' Shows the repository property dialog for dmId, passing dmName by reference to ShowAndReturn,
    ''' and returns the dialog's result; if the form throws, the error is echoed and the function
    ''' returns its default value, DialogResult.None.
    ''' </summary>
    Friend Shared Function RepositoryProp(ByVal dmId As Integer, ByRef dmName As String) As DialogResult
        Dim frm As frmDm_DMRepositoryProp
        Try
            frm = New frmDm_DMRepositoryProp
            RepositoryProp = frm.ShowAndReturn(dmId, dmName)

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        frm = Nothing
    End Function
#End Region

#End Region

End Class

Public Class DmController
    ''' <summary>
    ''' Error state shared by every operation on this controller; it is exposed read-only through
    ''' Err so callers can inspect the last failure after a False return.
    ''' </summary>
    Private m_oErr As New ESDm.CesError
    ''' <summary>
    ''' Supplies the work directory that DocGetLocalPath downloads into; the prompt for an unset
    ''' directory checks DMConst.g_oDmsetting instead.
    ''' </summary>
    Private m_oDmSetting As DmSetting

    Sub New(ByVal dmSetting As DmSetting)
        m_oDmSetting = dmSetting
    End Sub

    ReadOnly Property Err() As ICesError
        Get
            Return m_oErr
        End Get
    End Property
#Region "Doc Operate"
    ''' <summary>
    ''' Returns True once the file is launched, and also when the user cancels the application
    ''' choice, because DocOpenFile counts a cancel as success.
    ''' </summary>
    Friend Function OpenDoc(ByVal docId As Integer, Optional ByRef caller As ICAXCallerForExcel = Nothing) As Boolean
        Try
            Dim sLocalPath As String = ""

            Dim iDocType As CESEnum_CaxDocType
            If Not DocGetLocalPath(docId, sLocalPath, iDocType) Then
                ' A False return with ErrNumber still zero comes from a prompt the user declined,
                ' so only a recorded error is passed on.
                If Err.ErrNumber <> 0 Then
                    m_oErr.CheckExecIsOk(Err)
                End If
                Return False
            End If

            If Not DocOpenFile(sLocalPath, iDocType, docId, caller) Then
                Return False
            End If

        Catch ex As Exception
            ' Any unexpected exception becomes error -50 with a resource message, so the caller
            ' only ever sees False.
            m_oErr.SetError(-50, ex.Message, ResourceControl.LoadResString("156", "246"))
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Lets DocGetCaxDocType decide how to launch the file; if it returns False, the file was
    ''' already started there or the user cancelled, and both count as success here.
    ''' </summary>
    Friend Function DocOpenFile(ByVal filePath As String, ByVal caxDocType As CESEnum_CaxDocType, ByVal docId As Integer, ByRef caller As ICAXCallerForExcel) As Boolean
        Try
            Dim sFileExt As String = PubFunc.GetFileExtend(filePath)

            Dim sCommand As String = ""
            If Not DocGetCaxDocType(sFileExt, filePath, caxDocType, sCommand) Then
                '打开失败不算错误，如直接取消执行
                Return True
            End If

            If Not String.IsNullOrEmpty(sCommand) Then
                ' A command chosen in the selection dialog is run with %1 replaced by the file
                ' path.
                Call PubFunc.RunCommand(sCommand.Replace("%1", filePath))
            Else
                Try
                    ' Opens the file with its associated program; a Win32Exception, such as no
                    ' associated program, falls back to the Windows Open With dialog, and any
                    ' other failure is ignored.
                    Process.Start(filePath)
                Catch ex As System.ComponentModel.Win32Exception
                    Process.Start("rundll32.exe", "SHELL32.DLL,OpenAs_RunDLL " & filePath)
                Catch ex As Exception
                End Try
            End If

            Return True
        Catch ex As Exception
            m_oErr.SetError(-50, ex.Message, ResourceControl.LoadResString("156", "286"))
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Acts only when the document type is unknown; for a known type it returns True with command
    ''' empty, so DocOpenFile shell-opens the file. A False return tells DocOpenFile to do nothing
    ''' more. An XML parse failure in LoadXml is not caught here and reaches DocOpenFile's handler.
    ''' </summary>
    Private Shared Function DocGetCaxDocType(ByVal docType As String, ByVal filePath As String, ByRef caxDocType As CESEnum_CaxDocType, ByRef command As String) As Boolean
        Dim bNeedSelect As Boolean = False

        Dim bUseAppInStore As Boolean = False

        Dim sAppInfo As String = ""
        If caxDocType = CESEnum_CaxDocType.kCaxTypeUnknown Then
            '先检查文件是否属于CAD图档
            Dim sf As New CoCESFileUtilsLib_x64.CoFileUtils
            ' Asks the file utility which applications can open this extension; the answer is an
            ' XML document of Item elements.
            sAppInfo = sf.FileOpenas(docType)

            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.LoadXml(sAppInfo)

            Dim xmlNodeList As System.Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes("Item[@iAppIsOpen=" & 0 & "]")

            If xmlNodeList.Count = 1 And bUseAppInStore Then
                caxDocType = CType(CType(xmlNodeList.Item(0), System.Xml.XmlElement).GetAttribute("iAppType"), CESEnum_CaxDocType)
            ElseIf xmlNodeList.Count > 1 And bUseAppInStore Then
                bNeedSelect = True
            Else
                '判断是否为EXCEL文件
                Try
                    ' The file is started here directly, with Excel given the quoted path, and
                    ' False is returned so the caller does not open it a second time.
                    If IsExcelFile(sAppInfo) Then
                        '调用Office打开EXCEL文件，不支持工作组模式，返回Nothing，由调用者处理
                        Process.Start("excel.exe", " /e" & Chr(34) & filePath & Chr(34))
                    Else
                        Process.Start(filePath)
                    End If
                    Return False
                Catch ex As System.ComponentModel.Win32Exception
                    Process.Start("rundll32.exe", "SHELL32.DLL,OpenAs_RunDLL " & filePath)
                    Return False
                Catch ex As Exception
                    ' Failures other than Win32Exception fall through to the selection dialog, so
                    ' the user can still pick an application.
                    bNeedSelect = True
                End Try
            End If

        End If

        If bNeedSelect Then
            Dim frm As New frmDm_SelectOpenApp
            Dim sDocName As String = PubFunc.GetFileName(filePath)
            ' The dialog may fill in caxDocType and command; a False result means the user
            ' cancelled, which ends the open without an error.
            If Not frm.ShowAndReturn(sDocName, sAppInfo, caxDocType, command) Then
                '用户取消操作，返回false
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Resets the error state, loads the document record, and downloads it only when there is no
    ''' local copy or the local revision differs from the server revision. It then returns the local
    ''' path and type. Every failure returns False with m_oErr set, except the declined prompts,
    ''' which leave it at zero.
    ''' </summary>
    Friend Function DocGetLocalPath(ByVal docId As Integer, ByRef localPath As String, Optional ByRef caxDocType As CESEnum_CaxDocType = CESEnum_CaxDocType.kCaxTypeUnknown) As Boolean
        Try
            m_oErr.Reset()
            Dim oDoc As New ESDm.DmDoc(g_newConnState, "")
            If Not oDoc.GetOne(docId, True) Then
                m_oErr.CheckExecIsOk(oDoc, "")
                Return False
            End If

            '本地上没有或本地上的版本已更新
            If Not DocOnLocal(oDoc) Or oDoc.revision <> oDoc.LocalRevision Then
                Dim workDir As String = m_oDmSetting.GetWorkDir()
                If workDir = "" Then
                    ' With no work directory, the user is prompted only if a local path has never
                    ' been set; otherwise no prompt appears and the download goes ahead.
                    If DMConst.g_oDmsetting.hadSetLocPath = False Then
                        If ErrorControl.EchoMsg(ResourceControl.LoadResString("156", "340"), MessageBoxButtons.YesNo).Equals(DialogResult.Yes) Then
                            '如果用户没有设置工作目录，则弹出设置工作目录窗口
                            Dim frm As frmDm_SetWorkDir
                            Try
                                frm = New frmDm_SetWorkDir
                                If frm.ShowAndReturn(DMConst.g_oDmsetting.GetWorkDir()) <> System.Windows.Forms.DialogResult.OK Then
                                    Return False
                                End If
                            Catch ex As Exception
                                ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
                            End Try
                            frm = Nothing
                        Else
                            Return False
                        End If
                    End If
                ElseIf Not IO.Directory.Exists(workDir) Then
                    ' The error is recorded before asking, so declining to create the directory
                    ' returns False with that error still set.
                    m_oErr.SetError(-1, ResourceControl.LoadResString("156", "372"), "")
                    If ErrorControl.EchoMsg(ResourceControl.LoadResString("156", "373"), MessageBoxButtons.YesNo).Equals(DialogResult.Yes) Then
                        IO.Directory.CreateDirectory(workDir)
                    Else
                        Return False
                    End If
                End If

                ' The work directory is read again rather than reusing workDir, so a directory set
                ' through the dialog above is the one used.
                If Not oDoc.DownLoad(m_oDmSetting.GetWorkDir(), False, False) Then
                    m_oErr.CheckExecIsOk(oDoc, "")
                    Return False
                Else
                    Dim docsBeDependOn As New DmDocs(g_newConnState, "", False)
                    If Not docsBeDependOn.GetAllBeDepended(oDoc.docId, False) Then
                        m_oErr.CheckExecIsOk(docsBeDependOn, "")
                        Return False
                    Else
                        ' A failed dependency download is recorded in m_oErr but stops neither the
                        ' loop nor the open of the main document.
                        For Each tDoc As DmDoc In docsBeDependOn.List
                            If Not tDoc.DownLoad(m_oDmSetting.GetWorkDir(), False, False) Then
                                m_oErr.CheckExecIsOk(tDoc, "")
                            End If
                        Next

                        ' Copies not checked out by the logged-in user are made read-only. Any
                        ' failure while setting the attributes is ignored, so the open still
                        ' succeeds.
                        Try
                            '将本地文件设为只读
                            If oDoc.checkoutById <> g_newConnState.loginInfo.userId Then
                                Dim dMainFile As New System.IO.FileInfo(oDoc.localPath)
                                If dMainFile.Exists Then
                                    dMainFile.IsReadOnly = True
                                End If
                            End If

                            For Each newDoc As DmDoc In docsBeDependOn.List
                                If newDoc.checkoutById <> g_newConnState.loginInfo.userId Then
                                    Dim dSubFile As New System.IO.FileInfo(newDoc.localPath)
                                    If dSubFile.Exists Then
                                        dSubFile.IsReadOnly = True
                                    End If
                                End If
                            Next

                        Catch ex As Exception

                        End Try

                    End If

                End If
            End If
            ' Reached both after a download and when the local copy was already current, so
            ' localPath always comes from the record.
            localPath = oDoc.localPath
            caxDocType = CType(oDoc.caxDocType, CESEnum_CaxDocType)
            Return True
        Catch ex As COMException
            m_oErr.SetError(ex)
        Catch ex As Exception
            m_oErr.SetError(-1, ex.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' True only when the record has a non-empty local path and a file exists there; the revision
    ''' is checked by the caller.
    ''' </summary>
    Private Shared Function DocOnLocal(ByVal doc As DmDoc) As Boolean
        If String.IsNullOrEmpty(doc.localPath) Then
            Return False
        Else
            If Not IO.File.Exists(doc.localPath) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks in the main document first and stops on its failure. Dependent documents and added
    ''' documents are then checked in with the same keepCheckedOut flag, and their failures are
    ''' recorded without aborting. Finally the added documents' ids are linked to the main document
    ''' as dependencies.
    ''' </summary>
    Friend Function DocCheckIn(ByVal desc As String, ByVal keepCheckedOut As Boolean, ByVal docMain As DmDoc, ByVal docsBeDependOn As DmDocs, ByVal docsNeedCheckedIn As DmDocs, ByVal docsNeedAdd As DmDocs, ByRef msg As String, ByVal rcId As String, ByVal rtId As String, ByVal docMatch As CesEnum_DocMatch) As Boolean
        Try
            m_oErr.Reset()
            '上传主文档
            If Not docMain.CheckIn(docMain.localPath, keepCheckedOut, desc, rcId, rtId, docMatch) Then
                m_oErr.CheckExecIsOk(docMain, "")
                Return False
            End If
            '更新被依赖的文档
            If Not docsBeDependOn Is Nothing AndAlso docsBeDependOn.Count > 0 Then
                For i As Integer = 0 To docsBeDependOn.Count - 1
                    ' Dependent documents get an empty description and no rcId, rtId or match
                    ' option; only the main document carries those.
                    If Not docsBeDependOn.Item(i).CheckIn(docsBeDependOn.Item(i).localPath, keepCheckedOut, "", "", "", Nothing) Then
                        m_oErr.CheckExecIsOk(docsBeDependOn.Item(i), "")
                    End If
                Next
            End If

            '上传需要同时更新的文档，同时增加依赖关系
            Dim lsDependDocs As String = ""
            If Not docsNeedAdd Is Nothing AndAlso docsNeedAdd.Count > 0 Then
                For i As Integer = 0 To docsNeedAdd.Count - 1
                    If Not docsNeedAdd.Item(i).CheckIn(docsNeedAdd.Item(i).localPath, keepCheckedOut, "", "", "", Nothing) Then
                        m_oErr.CheckExecIsOk(docsNeedAdd.Item(i), "")
                    End If
                    ' Each added document's id is appended with a "##" separator whether or not
                    ' its own check-in succeeded.
                    lsDependDocs &= docsNeedAdd.Item(i).docId & "##"
                Next
            End If

            If lsDependDocs <> "" Then
                lsDependDocs = Left(lsDependDocs, lsDependDocs.Length - 1)
                ' A failure to record the dependency list is the only failure after the main
                ' check-in that makes the whole method return False.
                If Not docMain.addDependDoc(lsDependDocs) Then
                    m_oErr.CheckExecIsOk(docMain, "")
                    Return False
                End If
            End If

            Return True
        Catch ex As COMException
            m_oErr.SetError(ex)
        Catch ex As Exception
            m_oErr.SetError(-1, ex.Message, "")
        End Try
        Return False
    End Function
#End Region

#Region "File Operate"

    ''' <summary>
    ''' Fills the user file name, extension and size fields of oDoc from filePath, with crc set to
    ''' the literal text "NULL". It returns True only when the global work directory exists;
    ''' otherwise it shows a message and returns the default False.
    ''' </summary>
    Friend Shared Function AddDoc(ByRef oDoc As DmDoc, ByVal filePath As String) As Boolean
        With oDoc
            ' The name is taken after the last backslash; a path with no backslash uses the whole
            ' string.
            .filenameUser = filePath.Substring(filePath.LastIndexOf("\") + 1)

            .crc = "NULL"
            If .caxDocType = CESEnum_CaxDocType.kCaxTypeOffice Then
                Dim sName As String = .filenameUser
                If .filenameUser.Contains(".") Then
                    ' For Office documents a purely numeric last extension is dropped first:
                    ' "plan.xls.3" gives sName "plan.xls".
                    If IsNumeric(.filenameUser.Substring(.filenameUser.LastIndexOf(".") + 1)) Then
                        sName = .filenameUser.Substring(0, .filenameUser.LastIndexOf("."))
                    End If
                End If

                ' Contains here is case-sensitive and tests the last four characters against the
                ' joined list, so "plan.xls" matches ".xls"; filenameUser becomes "plan.xls" and
                ' ext becomes "xls".
                If sName.Length >= 4 AndAlso ".doc;.xls;.txt;.jpg".Contains(sName.Substring(sName.Length - 4, 4)) Then
                    .filenameUser = sName
                    .ext = .filenameUser.Substring(.filenameUser.LastIndexOf(".") + 1)
                Else
                    ' With no dot in the name, LastIndexOf returns -1 and ext becomes the whole
                    ' name, whereas the non-Office branch sets ext to empty.
                    .ext = .filenameUser.Substring(.filenameUser.LastIndexOf(".") + 1)
                End If
            Else
                If .filenameUser.Contains(".") Then
                    .ext = .filenameUser.Substring(.filenameUser.LastIndexOf(".") + 1)
                Else
                    .ext = ""
                End If

            End If

            ' The three size fields are handed to GetFileSpace together with the source path.
            Call PubFunc.GetFileSpace(filePath, .sizeG, .sizeM, .sizeKB)
        End With

        Dim sWorkDir As String = DMConst.g_oDmsetting.GetWorkDir()
        If Not IO.Directory.Exists(sWorkDir) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("156", "387"), ResourceControl.LoadResString("14", "160"))
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' True only when the application list has exactly one Item whose sAppName equals one of the
    ''' two fixed EXCEL.EXE paths, compared without case; unparsable XML gives False.
    ''' </summary>
    Private Shared Function IsExcelFile(ByVal sAppInfo As String) As Boolean
        Try
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.LoadXml(sAppInfo)

            Dim xmlNodeList As System.Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes("Item")
            If xmlNodeList.Count = 1 Then
                Dim ele As Xml.XmlElement = CType(xmlNodeList.Item(0), System.Xml.XmlElement)

                Dim sType As String = ele.GetAttribute("sAppName")
                If sType = "X:\Microsoft Office\Office12\EXCEL.EXE" _
                    Or sType = "D:\Microsoft Office\Office12\EXCEL.EXE" Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region
End Class

Public Class DMKey

    #Region "其他定义"
    ''' <summary>
    ''' Maps a tree node type to an icon file name; file and document nodes share one icon, and
    ''' every other type gets the fallback icon.
    ''' </summary>
    Friend Shared Function NodeIcon(ByVal tp As Integer) As String
        Select Case tp
            Case NodeType.kFolderType
                Return "VB_C008.ICO"
            Case NodeType.kDmBaseType
                Return "management.ico"
            Case NodeType.kDmType
                Return "layoutmanager.ico"
            Case NodeType.kDmFileType, NodeType.kDmDocType
                Return "VB_C007.ICO"
            Case Else
                Return "VB_C005.ico"
        End Select
    End Function
#End Region

End Class

''' <summary>
''' Enabled state for each menu command; as a structure, each copy is independent of the others.
''' </summary>
Public Structure DMMenuState
    Friend NewDM As Boolean
    Friend Prop As Boolean
    Friend SetAdmin As Boolean
    Friend BaseLine As Boolean
    Friend Backup As Boolean
    Friend NewDirectory As Boolean
    Friend AddDoc As Boolean
    Friend AddFolder As Boolean
    Friend AddDirectory As Boolean
    Friend Auth As Boolean
    Friend Rename As Boolean
    Friend Delete As Boolean
    Friend Transfer As Boolean
    Friend DMRecords As Boolean
    Friend DMCheck As Boolean

    Friend OpenDoc As Boolean
    Friend SaveAs As Boolean
    Friend CheckOut As Boolean
    Friend CheckOutCancel As Boolean
    Friend CheckIn As Boolean
    Friend RenameDoc As Boolean
    Friend MoveDoc As Boolean
    Friend DeleteDoc As Boolean

    ''' <summary>
    ''' Clears all 23 flags; a new instance already starts all False, so this matters when one value
    ''' is reused for another node.
    ''' </summary>
    Friend Sub Init()
        Me.NewDM = False
        Me.Prop = False
        Me.SetAdmin = False
        Me.BaseLine = False
        Me.Backup = False
        Me.NewDirectory = False
        Me.AddDoc = False
        Me.AddDirectory = False
        Me.AddFolder = False
        Me.Auth = False
        Me.Rename = False
        Me.Delete = False
        Me.Transfer = False
        Me.DMRecords = False
        Me.DMCheck = False

        Me.OpenDoc = False
        Me.SaveAs = False
        Me.CheckOut = False
        Me.CheckOutCancel = False
        Me.CheckIn = False
        Me.RenameDoc = False
        Me.MoveDoc = False
        Me.DeleteDoc = False
    End Sub
End Structure

''' <summary>
''' Current-node data for the document-management tree, adding ids, types and a data filter to
''' CurrentNodeBase.
''' </summary>
Public Class DMNodeInfo
    Inherits CurrentNodeBase

    Private m_iDMID As Integer
    Private m_iFOLDERID As Integer
    Private m_iDMType As Integer
    Private m_iFolderType As Integer
    Private m_sDataFilter As String = ""

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Resets the base node first, then the four numeric fields; DataFilter is not reset here and
    ''' keeps whatever value it already had.
    ''' </summary>
    Friend Overrides Sub Init()
        MyBase.Init()

        m_iDMID = 0
        m_iFOLDERID = 0
        m_iDMType = 0
        m_iFolderType = 0

    End Sub

    Friend Property DMID() As Integer
        Get
            Return m_iDMID
        End Get
        Set(ByVal Value As Integer)
            m_iDMID = Value
        End Set
    End Property

    Friend Property FOLDERID() As Integer
        Get
            Return m_iFOLDERID
        End Get
        Set(ByVal Value As Integer)
            m_iFOLDERID = Value
        End Set
    End Property

    Friend Property DMType() As Integer
        Get
            Return m_iDMType
        End Get
        Set(ByVal Value As Integer)
            m_iDMType = Value
        End Set
    End Property

    Friend Property FolderType() As Integer
        Get
            Return m_iFolderType
        End Get
        Set(ByVal Value As Integer)
            m_iFolderType = Value
        End Set
    End Property

    Friend Property DataFilter() As String
        Get
            Return m_sDataFilter
        End Get
        Set(ByVal Value As String)
            m_sDataFilter = Value
        End Set
    End Property

End Class

Public Class FolderAuth
    Public FolderId As String    '角色所属的文件夹Id，如果是用户自己的角色，该属性为""
    Public Read As Boolean      '是否有读权限
    Public Write As Boolean     '是否有写权限（包含读权限）
    Public Manage As Boolean    '是否有管理权限
    ''' <summary>
    ''' Every right defaults to False, so only the folder id is required.
    ''' </summary>
    Public Sub New(ByVal Fid As String, Optional ByVal R As Boolean = False, Optional ByVal W As Boolean = False, Optional ByVal M As Boolean = False)
        FolderId = Fid
        Read = R
        Write = W
        Manage = M
    End Sub
End Class
Public Class FolderStru
    Public FolderId As String        '文件夹Id
    Public FolderName As String    '文件夹名称
    Public ParentsId As String    '父文件夹Id
    ''' <summary>
    ''' ParentsId defaults to an empty string when no parent is given.
    ''' </summary>
    Public Sub New(ByVal Fid As String, ByVal FName As String, Optional ByVal PId As String = "")
        FolderId = Fid
        FolderName = FName
        ParentsId = PId
    End Sub
End Class
