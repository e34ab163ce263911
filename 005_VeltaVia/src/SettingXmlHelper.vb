' Keeps per-user client preferences in one XML file at m_sPath: window bounds, locked columns,
' filters, grid sort, default folders, printers, close prompts, language and login-screen options.
' Each public method that uses the file loads it into a fresh XmlDocument, reads or edits nodes,
' and saves again after a change, so nothing is cached and the last save wins. Per-user data lives
' under root/server/app/user, found by GetUserNodeOfServerApp from g_newConnState, which must be
' filled in first. Language, DefaultPath and login sit directly under the root. Only GetUiSetting,
' through FirstLoadSettingsXmlFile, creates a missing file.
Option Compare Text

Imports System.Xml
Imports System.IO

Public Class SettingXmlHelper

    ''' <summary>
    ''' Login-screen options last read by GetUiSetting. Until that runs every field holds its
    ''' default (False or Nothing), and each call to GetUiSetting replaces the whole value.
    ''' </summary>
    Public Shared m_customSetting As tpCustomSetting

    ''' <summary>
    ''' Flat copy of the login element's attributes. The Boolean fields become True only when the
    ''' attribute reads "1", except RegUserEnabled and ResetPwdEnabled, which are also True when the
    ''' attribute is missing or empty.
    ''' </summary>
    Public Structure tpCustomSetting
        Public showSavePwd As Boolean '0是否显示"保存密码"
        Public customIcon As Boolean
        Public customHeaderImg As Boolean
        Public customNewsImg As Boolean
        Public newsUrl As String '网址
        Public windowCaption As String '窗口标题
        Public HasLoginTitle As Boolean '标题
        Public title As String '右侧标题
        Public RegUserEnabled As Boolean '是否允许用户自己注册
        Public ResetPwdEnabled As Boolean  '是否允许用户自己重置密码
        Public showAutoLogin As Boolean '是否显示“自动登录”、“记住密码”
    End Structure

    ''' <summary>
    ''' Shared by every method that touches the file. It defaults to settings.xml in the startup
    ''' folder and only SetAppPath changes it.
    ''' </summary>
    Private Shared m_sPath As String = Windows.Forms.Application.StartupPath & "\settings.xml"

    ''' <summary>
    ''' Appends "\settings.xml" to the given folder, so "D:\Client" becomes
    ''' "D:\Client\settings.xml". It neither checks nor creates the file, and calls made before it
    ''' use the startup-folder default.
    ''' </summary>
    Public Shared Sub SetAppPath(ByVal path As String)
        m_sPath = path & "\settings.xml"
    End Sub

    ''' <summary>
    ''' Returns the attribute's text when it exists, and the caller's default when the element or
    ''' the attribute is missing. GetAttribute alone would give "" for a missing attribute. Checking
    ''' GetNamedItem first lets GetCloseConfig pass "1", so an absent Close or Hint counts as True
    ''' while an explicit empty value does not.
    ''' </summary>
    Private Shared Function GetNodeAttrVal(ByRef node As XmlElement, ByVal attrName As String, Optional ByVal defaultValIfAttrNotExists As String = "") As String
        If node Is Nothing Then
            Return defaultValIfAttrNotExists
        End If

        If node.Attributes.GetNamedItem(attrName) Is Nothing Then
            Return defaultValIfAttrNotExists
        Else
            Return node.GetAttribute(attrName)
        End If
    End Function

    ''' <summary>
    ''' 保存底部导航页面高度（解决叫REP的导航仍然显示导航栏带来的空白问题）
    ''' </summary>
    ''' <param name="val"></param>
    ''' <remarks></remarks>
    Public Shared Sub SaveUoNavgSplitterDistance(ByVal val As Integer)
        Try
            ' Zero and negative heights, a missing file and an unchanged value are all ignored, so
            ' the file is rewritten only for a new positive height. The comparison reloads the
            ' file through LoadUoNavgSplitterDistance, which gives 0 when nothing is stored.
            If val <= 0 Then Exit Sub
            If IO.File.Exists(m_sPath) = False Then Exit Sub
            Dim d = LoadUoNavgSplitterDistance()
            If d = val Then Exit Sub

            'Update DOM
            Dim xmlDoc As New XmlDocument()
            Dim xmlRoot As XmlElement
            Dim xmlUserNd As XmlElement
            xmlDoc.Load(m_sPath)
            xmlRoot = xmlDoc.DocumentElement
            xmlUserNd = GetUserNodeOfServerApp(xmlRoot, True) '这也好，每个登陆帐号一个设置

            If xmlUserNd Is Nothing Then Exit Sub

            ' The height is kept in the ugns attribute of the current account's user element, the
            ' same name LoadUoNavgSplitterDistance reads.
            xmlUserNd.SetAttribute("ugns", CStr(val))
            xmlDoc.Save(m_sPath)
        Catch ex As Exception
            ' Failures are reported through EchoError and not rethrown, so a locked or malformed
            ' file only drops this save.
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
            Exit Sub
        End Try
    End Sub

    Private Shared Function GetUserNodeOfServerApp(ByVal root As XmlElement, ByVal notExistsThenCreate As Boolean) As XmlElement
        Dim xmlDoc As XmlDocument = root.OwnerDocument
        Dim srvNd As XmlElement = root.SelectSingleNode("server[@server='" & g_newConnState.server & "']")

        If srvNd Is Nothing Then
            If notExistsThenCreate = False Then Return Nothing

            srvNd = xmlDoc.CreateElement("server")
            root.AppendChild(srvNd)
            srvNd.SetAttribute("server", g_newConnState.server)
        End If

        Dim appNd As XmlElement = srvNd.SelectSingleNode("app[@appid='" & CStr(g_newConnState.loginInfo.appId) & "']")
        If appNd Is Nothing Then
            If notExistsThenCreate = False Then Return Nothing

            appNd = xmlDoc.CreateElement("app")
            srvNd.AppendChild(appNd)
            appNd.SetAttribute("appid", CStr(g_newConnState.loginInfo.appId))
        End If

        Dim userNd As XmlElement = appNd.SelectSingleNode("user[@userid='" & CStr(g_newConnState.loginInfo.userId) & "']")
        If userNd Is Nothing Then
            If notExistsThenCreate = False Then Return Nothing

            userNd = xmlDoc.CreateElement("user")
            appNd.AppendChild(userNd)
            userNd.SetAttribute("userid", CStr(g_newConnState.loginInfo.userId))
        End If

        Return userNd
    End Function

    ''' <summary>
    ''' 加载底部导航页面高度（解决叫REP的导航仍然显示导航栏带来的空白问题）
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function LoadUoNavgSplitterDistance() As Integer
        ' Returns 0 for a missing file, an absent user branch, a missing or non-numeric ugns
        ' value, or any error, so 0 means no stored height.
        Try
            'Open:ForReading
            If IO.File.Exists(m_sPath) = False Then
                Return 0
            End If

            Dim xmlDoc As New XmlDocument()
            Dim xmlRoot As XmlElement
            Dim xmlUserNd As XmlElement
            xmlDoc.Load(m_sPath)
            xmlRoot = xmlDoc.DocumentElement
            xmlUserNd = GetUserNodeOfServerApp(xmlRoot, False)

            ' IsNumeric accepts decimals and CInt rounds halves to even, so a hand-edited "250.5"
            ' loads as 250 and "251.5" as 252.
            If xmlUserNd IsNot Nothing AndAlso IsNumeric(xmlUserNd.GetAttribute("ugns")) Then
                Return CInt(xmlUserNd.GetAttribute("ugns"))
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Moves settings that were stored under the client IP to the server name. When no server
    ''' element matches g_newConnState.server but one matches clientInfo.ip, that element's server
    ''' attribute is rewritten, and its app and user children carry over unchanged. Every error is
    ''' swallowed.
    ''' </summary>
    Public Shared Sub RepairIpErrorInXmlFile()
        Try
            If g_newConnState.clientInfo.ip = g_newConnState.server Then Exit Sub
            If IO.File.Exists(m_sPath) = False Then Exit Sub

            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(m_sPath)
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement

            Dim srvNd As XmlElement = xmlRoot.SelectSingleNode("server[@server='" & g_newConnState.server & "']")

            ' If the server name already has its own element, the IP-keyed element is left alone,
            ' so two server elements never end up with the same name.
            If srvNd IsNot Nothing Then Exit Sub

            '存在旧xml数据中用IP保存配置的错误，及时修复
            srvNd = xmlRoot.SelectSingleNode("server[@server='" & g_newConnState.clientInfo.ip & "']")

            If srvNd Is Nothing Then Exit Sub

            srvNd.SetAttribute("server", g_newConnState.server)
            xmlDoc.Save(m_sPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Loads m_sPath into the caller's document and returns True only when an existing file parsed.
    ''' For a missing file it writes a new file holding just a Settings root and still returns
    ''' False, so GetUiSetting keeps its defaults on first run. The save sits outside the Try, so a
    ''' folder that cannot be written lets the exception reach the caller.
    ''' </summary>
    Private Shared Function FirstLoadSettingsXmlFile(ByVal xml As XmlDocument) As Boolean
        Dim loadResult As Boolean = False
        Try
            If IO.File.Exists(m_sPath) = False Then
                loadResult = False
            Else
                xml.Load(m_sPath)
                loadResult = True
            End If
        Catch ex As Exception
            loadResult = False
        End Try

        '首次运行此程序，则生成xml
        If loadResult = False Then
            xml.AppendChild(xml.CreateElement("Settings"))
            xml.Save(m_sPath)
        End If

        Return loadResult
    End Function

    ''' <summary>
    ''' Rebuilds m_customSetting from the login element directly under the root. RegUserEnabled and
    ''' ResetPwdEnabled start True and every other field starts False or Nothing. Those values stay
    ''' when the file is new or has no login element.
    ''' </summary>
    Public Shared Sub GetUiSetting()
        m_customSetting = New tpCustomSetting
        m_customSetting.RegUserEnabled = True
        m_customSetting.ResetPwdEnabled = True

        Dim xmlDoc As New XmlDocument
        If FirstLoadSettingsXmlFile(xmlDoc) = False Then
            Exit Sub
        End If
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement '根节点\Settings
        Dim loginNd As XmlElement = TryCast(xmlRoot.SelectSingleNode("login"), XmlElement)
        If loginNd IsNot Nothing Then
            Dim customNewsImg As String = GetNodeAttrVal(loginNd, "customPit", "")
            If customNewsImg = "" Then
                '兼容手工修改的老文件配置
                customNewsImg = GetNodeAttrVal(loginNd, "customNewsImg", "")
            End If
            ' Each flag is switched on only by the exact text "1"; "true" or an absent attribute
            ' leaves it False.
            m_customSetting.customNewsImg = customNewsImg = "1"
            m_customSetting.customHeaderImg = GetNodeAttrVal(loginNd, "customHeaderImg", "") = "1"
            m_customSetting.customIcon = GetNodeAttrVal(loginNd, "customIcon", "") = "1"
            ' Text settings are copied as stored and become "" when the attribute is missing.
            m_customSetting.newsUrl = GetNodeAttrVal(loginNd, "newsurl", "")
            m_customSetting.windowCaption = GetNodeAttrVal(loginNd, "wincaption", "")
            m_customSetting.HasLoginTitle = GetNodeAttrVal(loginNd, "hasLoginTitle", "") = "1"
            m_customSetting.title = GetNodeAttrVal(loginNd, "title", "")
            m_customSetting.showSavePwd = GetNodeAttrVal(loginNd, "showSavePwd", "") = "1"
            ' These two stay on unless switched off: "1" or a missing or empty attribute gives
            ' True, and any other value such as "0" gives False.
            m_customSetting.RegUserEnabled = (GetNodeAttrVal(loginNd, "RegUserEnabled", "") = "1") OrElse GetNodeAttrVal(loginNd, "RegUserEnabled", "") = ""
            m_customSetting.ResetPwdEnabled = (GetNodeAttrVal(loginNd, "ResetPwdEnabled", "") = "1") OrElse GetNodeAttrVal(loginNd, "ResetPwdEnabled", "") = ""
            m_customSetting.showAutoLogin = GetNodeAttrVal(loginNd, "showAutoLogin", "") = "1"
        End If
    End Sub

    ''' <summary>
    ''' Finds the login element directly under the given root. When there is none, it creates login
    ''' inside a Settings child of that root, creating the child first if needed, and returns it
    ''' without saving.
    ''' </summary>
    Private Shared Function GetLoginNode_(ByRef root As XmlElement) As XmlElement
        Dim xmlDoc As XmlDocument = root.OwnerDocument
        Dim loginNd As XmlElement = TryCast(root.SelectSingleNode("login"), XmlElement)
        If loginNd Is Nothing Then
            Dim settingsNd As XmlElement = TryCast(root.SelectSingleNode("Settings"), XmlElement)
            If settingsNd Is Nothing Then
                settingsNd = xmlDoc.CreateElement("Settings")
                root.AppendChild(settingsNd)
            End If

            loginNd = xmlDoc.CreateElement("login")
            settingsNd.AppendChild(loginNd)
        End If

        Return loginNd
    End Function

    ''' <summary>界面语言</summary>
    Public Shared Function GetLanguage() As String
        ' Returns the text of the root's Language element, or "lan1" when the file or element is
        ' missing or loading fails. An empty Language element yields "".
        Dim ret As String = "lan1"
        Try
            'Open:ForReading
            If IO.File.Exists(m_sPath) = False Then
                Return ret
            End If

            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(m_sPath)
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement '根节点\Settings

            If xmlRoot.SelectSingleNode("Language") Is Nothing Then
                Return ret
            End If
            ret = xmlRoot.SelectSingleNode("Language").InnerText
            Return ret
        Catch ex As Exception
            Return ret
        End Try
    End Function

    ''' <summary>
    ''' Writes lan as the text of the root's Language element, creating the element if needed. The
    ''' file is loaded without an existence check and every error is swallowed, so until
    ''' GetUiSetting has created the file this call changes nothing.
    ''' </summary>
    Public Shared Sub SetLanguage(ByVal lan As String)
        Try
            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(m_sPath)

            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement '根节点\?
            Dim nd As XmlElement = xmlRoot.SelectSingleNode("Language")

            If nd Is Nothing Then
                nd = xmlDoc.CreateElement("Language")
                xmlRoot.AppendChild(nd)
            End If

            nd.InnerText = lan
            xmlDoc.Save(m_sPath)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Looks up DefaultPath/&lt;name&gt; under the root, with the name chosen from pathType by the
    ''' Select below. SetDftPath holds the same list, and both must name the same elements for a
    ''' saved folder to be found again. Returns "" for a missing file, element or text, and a
    ''' reported error also gives "".
    ''' </summary>
    Public Shared Function GetDftPath(ByVal pathType As CESEnum_pathType) As String
        Dim xmlDoc As New XmlDocument()
        Dim xmlRoot As XmlElement = Nothing '根节点\?
        Dim xmlNdptNd As XmlElement = Nothing
        Dim xmlpathNd As XmlElement = Nothing
        Try
            'Open:ForReading
            If IO.File.Exists(m_sPath) = False Then
                Return ""
            End If

            xmlDoc.Load(m_sPath)
            xmlRoot = xmlDoc.DocumentElement '根节点\Settings
            xmlNdptNd = TryCast(xmlRoot.SelectSingleNode("DefaultPath"), XmlElement)
            If xmlNdptNd Is Nothing Then
                Return ""
            End If
            Dim xmlStrPath = ""
            Select Case pathType
                Case CESEnum_pathType.SaveTmp2Local
                    xmlStrPath = "SaveTmp2Local"
                Case CESEnum_pathType.SaveRep2Local
                    xmlStrPath = "SaveRep2Local"
                Case CESEnum_pathType.ExportForm
                    xmlStrPath = "ExportForm"
                Case CESEnum_pathType.ExportData
                    xmlStrPath = "ExportData"
                Case CESEnum_pathType.ImportData
                    xmlStrPath = "ImportData"
                Case CESEnum_pathType.ExportTmpPath
                    xmlStrPath = "ExportTmpPath"
                Case CESEnum_pathType.ImportTmpPath
                    xmlStrPath = "ImportTmpPath"
                Case CESEnum_pathType.BatchImportExcelPath
                    xmlStrPath = "BatchImportExcelPath"
                Case CESEnum_pathType.ExportTmpWordPath
                    xmlStrPath = "ExportTmpWordPath"
                Case CESEnum_pathType.CreateWordPath
                    xmlStrPath = "CreateWordPath"
                Case Else
            End Select
            xmlpathNd = TryCast(xmlNdptNd.SelectSingleNode(xmlStrPath), XmlElement)
            If xmlpathNd Is Nothing Then
                Return ""
            End If

            If String.IsNullOrEmpty(xmlpathNd.InnerText) Then
                Return ""
            End If

            Return xmlpathNd.InnerText
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Stores path as the text of DefaultPath/&lt;name&gt;, creating both elements when missing and
    ''' replacing any earlier text. An empty path or a missing file leaves the file unchanged, and
    ''' other failures are reported through EchoError.
    ''' </summary>
    Public Shared Sub SetDftPath(ByVal pathType As CESEnum_pathType, ByVal path As String)
        'Open:ForWriting
        Dim xmlDoc As New XmlDocument()
        Dim xmlRoot As XmlElement = Nothing

        Dim xmlNdpath As XmlElement
        Dim xmlpathNd As XmlElement
        Try
            If String.IsNullOrEmpty(path) Then
                Exit Sub
            End If
            If IO.File.Exists(m_sPath) = False Then Exit Sub

            xmlDoc.Load(m_sPath)
            xmlRoot = xmlDoc.DocumentElement '根节点\Settings
            xmlNdpath = TryCast(xmlRoot.SelectSingleNode("DefaultPath"), XmlElement)

            If xmlNdpath Is Nothing Then
                xmlNdpath = xmlDoc.CreateElement("DefaultPath")
                xmlRoot.AppendChild(xmlNdpath)
            End If
            Dim xmlStrPath = ""
            Select Case pathType
                Case CESEnum_pathType.SaveTmp2Local
                    xmlStrPath = "SaveTmp2Local"
                Case CESEnum_pathType.SaveRep2Local
                    xmlStrPath = "SaveRep2Local"
                Case CESEnum_pathType.ExportForm
                    xmlStrPath = "ExportForm"
                Case CESEnum_pathType.ExportData
                    xmlStrPath = "ExportData"
                Case CESEnum_pathType.ImportData
                    xmlStrPath = "ImportData"
                Case CESEnum_pathType.ExportTmpPath
                    xmlStrPath = "ExportTmpPath"
                Case CESEnum_pathType.ImportTmpPath
                    xmlStrPath = "ImportTmpPath"
                Case CESEnum_pathType.BatchImportExcelPath
                    xmlStrPath = "BatchImportExcelPath"
                Case CESEnum_pathType.ExportTmpWordPath
                    xmlStrPath = "ExportTmpWordPath"
                Case CESEnum_pathType.CreateWordPath
                    xmlStrPath = "CreateWordPath"
                Case Else
            End Select

            xmlpathNd = TryCast(xmlNdpath.SelectSingleNode(xmlStrPath), XmlElement)

            If xmlpathNd Is Nothing Then
                xmlpathNd = xmlDoc.CreateElement(xmlStrPath)
                xmlNdpath.AppendChild(xmlpathNd)
            End If

            xmlpathNd.InnerText = path
            xmlDoc.Save(m_sPath)

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Public Shared Sub SetLockColToXml(ByVal userId As Integer, ByVal nodeType As String, ByVal rtId As String, ByVal rttId As String, ByVal lockCol As Integer)
        Try
            Dim xmlDoc As XmlDocument
            Dim xmlRoot As XmlElement
            Dim xmlUserNd As XmlElement

            If IO.File.Exists(m_sPath) = False Then Exit Sub

            xmlDoc = New XmlDocument
            xmlDoc.Load(m_sPath)
            xmlRoot = xmlDoc.DocumentElement
            xmlUserNd = GetUserNodeOfServerApp(xmlRoot, True)

            If xmlUserNd Is Nothing Then Exit Sub

            Dim xmlLockColsNd = CType(xmlUserNd.SelectSingleNode("LockCols"), XmlElement)

            If xmlLockColsNd Is Nothing Then
                xmlLockColsNd = xmlDoc.CreateElement("LockCols")
                xmlUserNd.AppendChild(xmlLockColsNd)
            End If

            ' Under Option Compare Text this Select matches nodeType regardless of case. The XPath
            ' and CreateElement below use nodeType as passed, and XML names are case-sensitive.
            Select Case nodeType
                Case "Excel", "Sheet", "ColWidth"
                    Dim xmlStdCfgNd As XmlElement
                    Dim xmlLockColNd As XmlElement
                    xmlStdCfgNd = CType(xmlLockColsNd.SelectSingleNode(nodeType + "[@type='" + rtId + "']"), XmlElement)
                    If xmlStdCfgNd Is Nothing Then
                        xmlStdCfgNd = xmlDoc.CreateElement(nodeType)
                        xmlStdCfgNd.SetAttribute("type", rtId)
                        xmlLockColsNd.AppendChild(xmlStdCfgNd)
                    End If

                    xmlLockColNd = CType(xmlStdCfgNd.SelectSingleNode("Col[@ptid='" + rttId + "']"), XmlElement)
                    ' An existing Col is detached first and appended again only when a column is
                    ' kept, so an update moves the entry to the end and a -1 leaves it out.
                    If xmlLockColNd Is Nothing Then
                        xmlLockColNd = xmlDoc.CreateElement("Col")
                    Else
                        xmlStdCfgNd.RemoveChild(xmlLockColNd)
                    End If
                    If lockCol <> -1 Then
                        xmlLockColNd.SetAttribute("ptid", rttId)
                        xmlLockColNd.SetAttribute("col", CStr(lockCol))
                        xmlStdCfgNd.AppendChild(xmlLockColNd)
                    Else
                        ' Pruning walks upward: an empty type group, then an empty LockCols, then
                        ' the user element when it has no children and at most one attribute
                        ' (normally just userid). Removing the only lock of an account with no
                        ' other settings deletes its user element, while app and server stay. A
                        ' user that also carries ugns keeps its element.
                        If xmlStdCfgNd.ChildNodes.Count = 0 Then
                            xmlLockColsNd.RemoveChild(xmlStdCfgNd)
                        End If

                        If xmlLockColsNd.ChildNodes.Count = 0 Then
                            xmlUserNd.RemoveChild(xmlLockColsNd)
                        End If

                        If xmlUserNd.ChildNodes.Count = 0 AndAlso xmlUserNd.Attributes.Count <= 1 Then
                            xmlUserNd.ParentNode.RemoveChild(xmlUserNd)
                        End If
                    End If

                Case "OneCol"
                    Dim xmlOneColNd As XmlElement
                    ' Here the type attribute itself identifies the entry, so only LockCols and
                    ' the user element can become empty and be pruned.
                    xmlOneColNd = CType(xmlLockColsNd.SelectSingleNode(nodeType + "[@type='" + rtId + "']"), XmlElement)
                    If xmlOneColNd Is Nothing Then
                        xmlOneColNd = xmlDoc.CreateElement(nodeType)
                    Else
                        xmlLockColsNd.RemoveChild(xmlOneColNd)
                    End If
                    If lockCol <> -1 Then
                        xmlOneColNd.SetAttribute("type", rtId)
                        xmlOneColNd.SetAttribute("col", CStr(lockCol))
                        xmlLockColsNd.AppendChild(xmlOneColNd)
                    Else
                        If xmlLockColsNd.ChildNodes.Count = 0 Then
                            xmlUserNd.RemoveChild(xmlLockColsNd)
                        End If

                        If xmlUserNd.ChildNodes.Count = 0 AndAlso xmlUserNd.Attributes.Count <= 1 Then
                            xmlUserNd.ParentNode.RemoveChild(xmlUserNd)
                        End If
                    End If
                Case Else

            End Select

            xmlDoc.Save(m_sPath)
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the caller's dictionary with every stored lock for the current account, keyed
    ''' "&lt;id&gt;|&lt;kind&gt;". A Col with ptid 7 and col 3 under Excel gives "7|Excel" → 3, and
    ''' OneCol with type 12 and col 2 gives "12|OneCol" → 2. The dictionary must already exist, and
    ''' entries are added to what it holds. A key already present, from the caller or from one ptid
    ''' under two Excel groups, makes Add throw. The Catch then reports it, and the kinds not yet
    ''' read stay unloaded.
    ''' </summary>
    Public Shared Sub GetLockColFromXml(ByVal userId As Integer, ByRef LockCols As Dictionary(Of String, Integer))
        Dim xmlDoc As XmlDocument
        Dim xmlRoot As XmlElement
        Dim xmlUserNd As XmlElement

        Try
            If IO.File.Exists(m_sPath) = False Then Exit Sub

            xmlDoc = New XmlDocument
            xmlDoc.Load(m_sPath)
            xmlRoot = xmlDoc.DocumentElement
            xmlUserNd = GetUserNodeOfServerApp(xmlRoot, False)

            If xmlUserNd Is Nothing Then Exit Sub

            Dim xmlLockColsNd = CType(xmlUserNd.SelectSingleNode("LockCols"), XmlElement)

            If xmlLockColsNd Is Nothing Then Exit Sub

            GetLockCols(xmlLockColsNd, "Excel", LockCols)
            GetLockCols(xmlLockColsNd, "Sheet", LockCols)
            GetLockCols(xmlLockColsNd, "OneCol", LockCols)
            GetLockCols(xmlLockColsNd, "ColWidth", LockCols)
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one kind of lock into LockCols. Ids pass through CInt before forming the key, so ptid
    ''' "07" yields "7|Sheet", and a non-integer ptid, type or col throws to GetLockColFromXml. For
    ''' Excel, Sheet and ColWidth, the group's own type attribute is not part of the key.
    ''' </summary>
    Private Shared Sub GetLockCols(ByVal lockColsNode As XmlElement, ByVal type As String, ByRef LockCols As Dictionary(Of String, Integer))
        Dim xmlStdCfgNd As XmlElement
        Dim xmlLockColNd As XmlElement
        Dim xmlExcellLockColNd As XmlNodeList
        Dim xmlOneColLockColNd As XmlNodeList
        Dim strKey As String = ""
        Dim iCol As Integer
        Dim iPtid As Integer

        xmlOneColLockColNd = lockColsNode.SelectNodes(type)
        Select Case type
            Case "Excel", "Sheet", "ColWidth"
                For Each xmlStdCfgNd In xmlOneColLockColNd
                    xmlExcellLockColNd = xmlStdCfgNd.SelectNodes("Col")
                    For Each xmlLockColNd In xmlExcellLockColNd
                        iPtid = CInt(xmlLockColNd.GetAttribute("ptid"))
                        strKey = CStr(iPtid) + "|" + type
                        iCol = CInt(xmlLockColNd.GetAttribute("col"))
                        LockCols.Add(strKey, iCol)
                    Next
                Next
            Case "OneCol"
                For Each xmlLockColNd In xmlOneColLockColNd
                    iPtid = CInt(xmlLockColNd.GetAttribute("type"))
                    strKey = CStr(iPtid) + "|" + type
                    iCol = CInt(xmlLockColNd.GetAttribute("col"))
                    LockCols.Add(strKey, iCol)
                Next
        End Select
    End Sub


    Public Shared Sub SaveFormSettingsXml(ByVal form As BaseDialogForm, ByVal rtId As String, Optional ByVal stdId As Integer = 0)
        Try
            If form.WindowState = FormWindowState.Minimized Then Exit Sub
            If IO.File.Exists(m_sPath) = False Then Exit Sub

            Dim xmlDoc = New XmlDocument
            xmlDoc.Load(m_sPath)
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
            Dim xmlUserNd = GetUserNodeOfServerApp(xmlRoot, True)


            If xmlUserNd Is Nothing Then Return

            Dim xmlFrmNd As XmlElement
            Dim xmlFrmsNd = CType(xmlUserNd.SelectSingleNode("Forms[@id='" & rtId & "']"), XmlElement)
            If xmlFrmsNd Is Nothing Then
                xmlFrmsNd = xmlDoc.CreateElement("Forms")
                xmlUserNd.AppendChild(xmlFrmsNd)
                xmlFrmsNd.SetAttribute("id", rtId)
            End If

            Dim xmlStdFrmsNd As XmlElement

            If stdId = 0 Then
                xmlFrmNd = CType(xmlFrmsNd.SelectSingleNode("Form[@key='" & form.Name & "']"), XmlElement)
                If xmlFrmNd Is Nothing Then
                    xmlFrmNd = xmlDoc.CreateElement("Form")
                    xmlFrmsNd.AppendChild(xmlFrmNd)
                    xmlFrmNd.SetAttribute("key", form.Name)
                End If
            Else
                xmlStdFrmsNd = CType(xmlFrmsNd.SelectSingleNode("Std[@id='" & CStr(stdId) & "']"), XmlElement)
                If xmlStdFrmsNd Is Nothing Then
                    xmlStdFrmsNd = xmlDoc.CreateElement("Std")
                    xmlFrmsNd.AppendChild(xmlStdFrmsNd)
                    xmlStdFrmsNd.SetAttribute("id", CStr(stdId))
                End If

                xmlFrmNd = CType(xmlStdFrmsNd.SelectSingleNode("Form[@key='" & form.Name & "']"), XmlElement)
                If xmlFrmNd Is Nothing Then
                    xmlFrmNd = xmlDoc.CreateElement("Form")
                    xmlStdFrmsNd.AppendChild(xmlFrmNd)
                    xmlFrmNd.SetAttribute("key", form.Name)
                End If
            End If

            With xmlFrmNd
                ' State is the FormWindowState number: Normal 0, Minimized 1, Maximized 2. A
                ' maximized form drops any stored bounds, so LoadFormSettingsXml then restores
                ' only the state.
                .SetAttribute("State", CStr(form.WindowState))
                If form.WindowState <> FormWindowState.Maximized Then
                    .SetAttribute("Top", CStr(form.Top))
                    .SetAttribute("Left", CStr(form.Left))
                    .SetAttribute("Width", CStr(form.Width))
                    .SetAttribute("Height", CStr(form.Height))
                Else
                    .RemoveAttribute("Top")
                    .RemoveAttribute("Left")
                    .RemoveAttribute("Width")
                    .RemoveAttribute("Height")
                End If
            End With

            xmlDoc.Save(m_sPath)
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Public Shared Sub SaveFilterXml(ByVal rtId As String, ByVal fldXml As String)
        Try
            If String.IsNullOrEmpty(rtId) Then Exit Sub
            If IO.File.Exists(m_sPath) = False Then Exit Sub

            Dim xmlDoc = New XmlDocument
            xmlDoc.Load(m_sPath)
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
            Dim xmlUserNd = GetUserNodeOfServerApp(xmlRoot, True)
            If xmlUserNd Is Nothing Then Exit Sub

            Dim xmlFilterNd As XmlElement
            xmlFilterNd = CType(xmlUserNd.SelectSingleNode("Filter[@id='" & rtId & "']"), XmlElement)
            If xmlFilterNd Is Nothing Then
                xmlFilterNd = xmlDoc.CreateElement("Filter")
                xmlUserNd.AppendChild(xmlFilterNd)
                xmlFilterNd.SetAttribute("id", rtId)
            End If

            Dim xmlExcellLockColNd As XmlElement
            xmlExcellLockColNd = CType(xmlFilterNd.SelectSingleNode("Fields"), XmlElement)
            If xmlExcellLockColNd Is Nothing Then
                xmlExcellLockColNd = xmlDoc.CreateElement("Fields")
                xmlFilterNd.AppendChild(xmlExcellLockColNd)
            End If

            xmlExcellLockColNd.RemoveAll()
            xmlExcellLockColNd.InnerXml = fldXml
            xmlDoc.Save(m_sPath)
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the whole Filter element with its Fields child. It belongs to a document that is
    ''' never saved, so editing it changes nothing on disk. Nothing comes back for a missing file,
    ''' user branch or filter, or on any error.
    ''' </summary>
    Public Shared Function GetFilterXml(ByVal rtId As String) As XmlNode
        Try
            If IO.File.Exists(m_sPath) = False Then Return Nothing

            Dim xmlDoc = New XmlDocument
            xmlDoc.Load(m_sPath)
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
            Dim xmlUserNd = GetUserNodeOfServerApp(xmlRoot, False)

            If xmlUserNd Is Nothing Then Return Nothing

            Return xmlUserNd.SelectSingleNode("Filter[@id='" & rtId & "']")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies what SaveFormSettingsXml stored. The window state is set only when it differs. For a
    ''' non-maximized state, Top, Width and Height are applied as stored, and Left only when it lies
    ''' between 0 and the primary screen width: with a 1920-pixel screen, a Left of -8 or 2000 is
    ''' ignored while 1200 is used. A missing State or bound makes CInt("") throw, which is
    ''' reported.
    ''' </summary>
    Public Shared Sub LoadFormSettingsXml(ByVal form As BaseDialogForm, ByVal rtId As String, Optional ByVal stdId As Integer = 0)
        Try
            If IO.File.Exists(m_sPath) = False Then Exit Sub

            Dim xmlDoc = New XmlDocument
            xmlDoc.Load(m_sPath)
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
            Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, False)
            If xmlUserNd Is Nothing Then Exit Sub

            Dim xmlFrmNd As XmlElement
            If stdId = 0 Then
                xmlFrmNd = CType(xmlUserNd.SelectSingleNode("Forms[@id='" & rtId & "']/Form[@key='" & form.Name & "']"), XmlElement)
            Else
                xmlFrmNd = CType(xmlUserNd.SelectSingleNode("Forms[@id='" & rtId & "']/Std[@id='" & CStr(stdId) & "']/Form[@key='" & form.Name & "']"), XmlElement)
            End If
            If xmlFrmNd Is Nothing Then Exit Sub
            If CInt(form.WindowState) <> CInt(xmlFrmNd.GetAttribute("State")) Then
                form.WindowState = CType(CInt(xmlFrmNd.GetAttribute("State")), FormWindowState)
            End If
            If CInt(xmlFrmNd.GetAttribute("State")) <> 2 Then ' FormWindowState.Maximized
                ' SuspendLayout and ResumeLayout batch the four bound changes into a single layout
                ' pass.
                form.SuspendLayout()
                form.Top = CInt(xmlFrmNd.GetAttribute("Top"))
                Dim pp As Integer = CInt(xmlFrmNd.GetAttribute("Left"))
                If pp >= 0 Then
                    If pp <= Screen.PrimaryScreen.Bounds.Width Then form.Left = pp
                End If
                form.Width = CInt(xmlFrmNd.GetAttribute("Width"))
                form.Height = CInt(xmlFrmNd.GetAttribute("Height"))
                form.ResumeLayout(True)
                form.PerformLayout()
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the choices as Close and Hint attributes, "1" or "0", on the user element. There is
    ''' no Try and no file check, so a missing or locked file throws to the caller.
    ''' </summary>
    Public Shared Sub SaveCloseConfig(ByVal close As Boolean, ByVal hint As Boolean)
        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, True)

        If xmlUserNd Is Nothing Then Exit Sub

        xmlUserNd.SetAttribute("Close", CStr(IIf(close, 1, 0)))
        xmlUserNd.SetAttribute("Hint", CStr(IIf(hint, 1, 0)))
        xmlDoc.Save(m_sPath)
    End Sub

    ''' <summary>
    ''' Both outputs are set to True before the file is read. They stay True when the user branch or
    ''' an attribute is absent, and even when Load throws to the caller. Only a stored value other
    ''' than "1" turns one off.
    ''' </summary>
    Public Shared Sub GetCloseConfig(ByRef close As Boolean, ByRef hint As Boolean)
        close = True
        hint = True
        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, False)

        If xmlUserNd Is Nothing Then Exit Sub

        close = GetNodeAttrVal(xmlUserNd, "Close", "1") = "1"
        hint = GetNodeAttrVal(xmlUserNd, "Hint", "1") = "1"
    End Sub

    ''' <summary>
    ''' Saves "Cover" or "NoCover"; GetDeptImportConfig returns True only for "Cover".
    ''' </summary>
    Public Shared Sub SetDeptImportConfig(ByVal isCover As Boolean)
        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, True)
        If xmlUserNd Is Nothing Then Exit Sub

        xmlUserNd.SetAttribute("DeptImportConfig", CStr(IIf(isCover, "Cover", "NoCover")))
        xmlDoc.Save(m_sPath)
    End Sub

    ''' <summary>
    ''' Reads with create set to True, but the built elements are never saved. Under Option Compare
    ''' Text "cover" also gives True, while an absent attribute reads as "" and gives False.
    ''' </summary>
    Public Shared Function GetDeptImportConfig() As Boolean
        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, True)
        If xmlUserNd Is Nothing Then Return False

        Return xmlUserNd.GetAttribute("DeptImportConfig") = "Cover"
    End Function

    ''' <summary>
    ''' Same Cover/NoCover pattern as the department setting, under UserImportConfig.
    ''' GetUserImportConfig likewise builds unsaved elements and matches "Cover" regardless of case.
    ''' </summary>
    Public Shared Sub SetUserImportConfig(ByVal isCover As Boolean)
        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, True)
        If xmlUserNd Is Nothing Then Exit Sub

        xmlUserNd.SetAttribute("UserImportConfig", CStr(IIf(isCover, "Cover", "NoCover")))
        xmlDoc.Save(m_sPath)
    End Sub

    Public Shared Function GetUserImportConfig() As Boolean
        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, True)
        If xmlUserNd Is Nothing Then Return False

        Return xmlUserNd.GetAttribute("UserImportConfig") = "Cover"
    End Function

    ''' <summary>
    ''' Removing both attributes makes GetCloseConfig fall back to True for close and hint. An
    ''' absent user branch is left untouched.
    ''' </summary>
    Public Shared Sub ResetDefaultCloseOption()
        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, False)
        If xmlUserNd Is Nothing Then Exit Sub

        xmlUserNd.RemoveAttribute("Close")
        xmlUserNd.RemoveAttribute("Hint")
        xmlDoc.Save(m_sPath)
    End Sub

    ''' <summary>
    ''' Stores one tree state per user and std as a Std element directly under the current account's
    ''' user element. It is matched on both its User and Std attributes and updated in place when
    ''' found. Any error, a missing file included, is swallowed.
    ''' </summary>
    Public Shared Sub SetStdListTreeExpandStatus(ByVal userId As Integer, ByVal stdId As Integer, ByVal status As Integer)
        Try
            Dim xmlDoc = New XmlDocument
            xmlDoc.Load(m_sPath)
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
            Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, True)
            If xmlUserNd Is Nothing Then Exit Sub

            Dim item As XmlElement = CType(xmlUserNd.SelectSingleNode(String.Format("Std[@User='{0}' and @Std='{1}']", userId, stdId)), XmlElement)
            If item Is Nothing Then
                item = xmlDoc.CreateElement("Std")
                xmlUserNd.AppendChild(item)
            End If
            item.SetAttribute("User", CStr(userId))
            item.SetAttribute("Std", CStr(stdId))
            item.SetAttribute("State", CStr(status))
            xmlDoc.Save(m_sPath)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored State, or 0 when no matching element exists. The Catch has no Return, so
    ''' an error ends the function with Integer's default 0, and a non-numeric State also reads as
    ''' 0.
    ''' </summary>
    Public Shared Function GetStdListTreeExpandStatus(ByVal userId As Integer, ByVal stdId As Integer) As Integer
        Try
            Dim xmlDoc = New XmlDocument
            xmlDoc.Load(m_sPath)
            Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
            Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, True)
            If xmlUserNd Is Nothing Then Return 0

            Dim item As XmlElement = CType(xmlUserNd.SelectSingleNode(String.Format("Std[@User='{0}' and @Std='{1}']", userId, stdId)), XmlElement)
            If item Is Nothing Then Return 0

            Return CInt(item.GetAttribute("State"))
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds a map from key to (column name, SortOrder) out of the children of grid under the user
    ''' element. Children lacking key, name or order are skipped, and for a repeated key the first
    ''' one wins. order holds the enum's number, which CInt turns back. There is no Try or file
    ''' check, so a missing file or a non-numeric order throws to the caller.
    ''' </summary>
    Public Shared Function LoadGridSort() As Dictionary(Of String, KeyValuePair(Of String, SortOrder))
        'Open:ForReading
        Dim result As New Dictionary(Of String, KeyValuePair(Of String, SortOrder))


        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.Load(m_sPath)


        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement '根节点\grid
        Dim xmlNode As XmlNode = GetUserNodeOfServerApp(xmlRoot, True).SelectSingleNode("grid")
        If Not xmlNode Is Nothing Then
            For Each childNode As XmlNode In xmlNode.ChildNodes
                If Not childNode.Attributes("key") Is Nothing AndAlso Not childNode.Attributes("name") Is Nothing AndAlso Not childNode.Attributes("order") Is Nothing Then
                    If result.ContainsKey(childNode.Attributes("key").Value) = False Then
                        result.Add(childNode.Attributes("key").Value, New KeyValuePair(Of String, SortOrder)(childNode.Attributes("name").Value, CType(CInt(childNode.Attributes("order").Value), SortOrder)))
                    End If
                End If
            Next

        End If

        Return result
    End Function

    ''' <summary>
    ''' Merges the given settings into grid: each key updates its node or adds a new one, and keys
    ''' absent from setting keep their stored nodes. CStr on the SortOrder writes its number,
    ''' matching the CInt in LoadGridSort. An existing node without name or order makes the update
    ''' throw before anything is saved.
    ''' </summary>
    Public Shared Sub SaveGridSort(ByVal setting As Dictionary(Of String, KeyValuePair(Of String, SortOrder)))
        'Open:ForWriting
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement '根节点\grid
        Dim xmlNode As XmlNode = GetUserNodeOfServerApp(xmlRoot, True)
        If xmlNode Is Nothing Then Exit Sub
        If xmlNode.SelectSingleNode("grid") Is Nothing Then
            xmlNode = xmlNode.AppendChild(xmlDoc.CreateElement("grid"))
        Else
            xmlNode = xmlNode.SelectSingleNode("grid")
        End If
        Dim tempNode As XmlNode
        For Each Item As String In setting.Keys
            tempNode = xmlNode.SelectSingleNode("node[@key='" & Item & "']")
            If tempNode Is Nothing Then
                tempNode = xmlNode.AppendChild(xmlDoc.CreateElement("node"))
                tempNode.Attributes.Append(xmlDoc.CreateAttribute("key")).Value = Item
                tempNode.Attributes.Append(xmlDoc.CreateAttribute("name")).Value = setting(Item).Key
                tempNode.Attributes.Append(xmlDoc.CreateAttribute("order")).Value = CStr(setting(Item).Value)
            Else
                tempNode.Attributes("name").Value = setting(Item).Key
                tempNode.Attributes("order").Value = CStr(setting(Item).Value)
            End If
        Next
        xmlDoc.Save(m_sPath)
    End Sub

    Public Shared Sub SavePopListGridWidth(ByVal stdId As String, ByVal columnId As String, ByVal columnWidth As Integer)
        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlNode = GetUserNodeOfServerApp(xmlRoot, True)
        If xmlUserNd Is Nothing Then Exit Sub

        Dim xmlListNode As XmlNode = xmlUserNd.SelectSingleNode("PopList")
        If xmlListNode Is Nothing Then
            xmlListNode = xmlDoc.CreateElement("PopList")
            xmlUserNd.AppendChild(xmlListNode)

        End If

        Dim xmlStdnode As XmlNode = xmlListNode.SelectSingleNode("std[@id='" & stdId & "']")
        Dim xmlStd As XmlElement

        If xmlStdnode Is Nothing Then
            xmlStd = xmlDoc.CreateElement("std")
            xmlStd.SetAttribute("id", stdId)
            xmlListNode.AppendChild(xmlStd)
        Else
            xmlStd = CType(xmlStdnode, XmlElement)
        End If

        xmlStd.SetAttribute("col" & columnId & "width", CStr(columnWidth))
        xmlDoc.Save(m_sPath)
    End Sub

    ''' <summary>
    ''' Returns the width saved by SavePopListGridWidth, or -1 when the user branch, PopList, std
    ''' element or attribute is missing. A non-numeric stored value throws.
    ''' </summary>
    Public Shared Function GetPopListGridWidth(ByVal stdId As String, ByVal columnId As String) As Integer
        Dim result As New Dictionary(Of String, Integer)

        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlNode = GetUserNodeOfServerApp(xmlRoot, False)
        If xmlUserNd Is Nothing Then Return -1

        Dim xmlListNode As XmlNode = xmlUserNd.SelectSingleNode("PopList")
        If xmlListNode Is Nothing Then Return -1

        Dim xmlStdnode As XmlNode = xmlListNode.SelectSingleNode("std[@id='" & stdId & "']")
        If xmlStdnode Is Nothing Then Return -1

        Dim xmlStd As XmlElement = CType(xmlStdnode, XmlElement)
        Dim s As String = xmlStd.GetAttribute("col" & columnId & "width")
        If String.IsNullOrEmpty(s) Then
            s = CStr(-1)
        End If
        Return CInt(s)
    End Function

    ''' <summary>
    ''' One Printer element per rtId under the user element holds the chosen printer name, and a
    ''' later call for the same rtId overwrites it.
    ''' </summary>
    Public Shared Sub SetPrinterSetting(ByVal rtId As String, ByVal printerName As String)
        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlElement = GetUserNodeOfServerApp(xmlRoot, True)
        If xmlUserNd Is Nothing Then Exit Sub

        Dim xmlPtrNd As XmlElement = CType(xmlUserNd.SelectSingleNode(String.Format("Printer[@type='{0}']", rtId)), XmlElement)
        If xmlPtrNd Is Nothing Then
            xmlPtrNd = xmlDoc.CreateElement("Printer")
            xmlUserNd.AppendChild(xmlPtrNd)
        End If

        xmlPtrNd.SetAttribute("type", rtId)
        xmlPtrNd.SetAttribute("name", printerName)
        xmlDoc.Save(m_sPath)
    End Sub

    ''' <summary>
    ''' Returns the stored printer name, or "" when nothing is saved for rtId or the user branch is
    ''' absent.
    ''' </summary>
    Public Shared Function GetPrinterSetting(ByVal rtId As String) As String
        Dim result As New Dictionary(Of String, Integer)

        Dim xmlDoc = New XmlDocument
        xmlDoc.Load(m_sPath)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        Dim xmlUserNd As XmlNode = GetUserNodeOfServerApp(xmlRoot, False)
        If xmlUserNd Is Nothing Then Return ""

        Dim xmlPtrNd As XmlElement = CType(xmlUserNd.SelectSingleNode(String.Format("Printer[@type='{0}']", rtId)), XmlElement)
        If xmlPtrNd Is Nothing Then Return ""

        Return xmlPtrNd.GetAttribute("name")
    End Function


    ''' <summary>
    ''' Reads the editor element under the user element. When it exists, its path goes to the ByRef
    ''' path and its name is returned. Otherwise path is left unchanged and String.Empty comes back.
    ''' A missing name or path attribute makes .Value throw; SaveDefaultEditor always writes both.
    ''' </summary>
    Public Shared Function GetDefaultEditor(ByRef path As String) As String
        Dim result As New Dictionary(Of String, KeyValuePair(Of String, SortOrder))

        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.Load(m_sPath)


        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement '根节点\grid
        Dim xmlNode As XmlNode = GetUserNodeOfServerApp(xmlRoot, True).SelectSingleNode("editor")
        If Not xmlNode Is Nothing Then
            path = xmlNode.Attributes("path").Value
            Return xmlNode.Attributes("name").Value
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Creates the editor element and both attributes when missing, then overwrites them. path
    ''' defaults to "", so calling with a name alone clears any stored path.
    ''' </summary>
    Public Shared Sub SaveDefaultEditor(ByVal name As String, Optional ByVal path As String = "")
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(m_sPath) 'Open:ForWriting


        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement '根节点\grid
        Dim xmlNode As XmlNode = GetUserNodeOfServerApp(xmlRoot, True)
        If xmlNode Is Nothing Then Exit Sub
        If xmlNode.SelectSingleNode("editor") Is Nothing Then
            xmlNode = xmlNode.AppendChild(xmlDoc.CreateElement("editor"))
        Else
            xmlNode = xmlNode.SelectSingleNode("editor")
        End If
        If xmlNode.Attributes("name") Is Nothing Then
            xmlNode.Attributes.Append(xmlDoc.CreateAttribute("name"))
        End If

        If xmlNode.Attributes("path") Is Nothing Then
            xmlNode.Attributes.Append(xmlDoc.CreateAttribute("path"))
        End If
        xmlNode.Attributes("name").Value = name
        xmlNode.Attributes("path").Value = path
        xmlDoc.Save(m_sPath)
    End Sub
End Class
