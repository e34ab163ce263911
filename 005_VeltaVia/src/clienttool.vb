' Gathers client connection helpers: holders for connection state and table names, unmapping of
' the shared esdb folder, and g_clientTool routines. Those routines cache the last app id and
' language, read department ids from per-user cache XML files, forward login calls to the security
' layer and emit monitor messages. GetConnBaseInfo and SetConnBaseInfo share the ConnInfo ini file
' beside the executable and the "client" record of clsConnImportantInfo, so what one writes the
' other reads. ConnectClienceGate lists gate-style members, two of which forward to
' clsEnvironment.
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports ESBase.Util.Encryption
Imports ESBase.Util.Helper
Imports System.Globalization
Imports ESUtil
Imports ESUtil.Log
Imports Newtonsoft.Json
Imports ESBP
Imports ESBP.Util

Partial Public Class ConnStateInfo
    Public server As String
    Public loginInfo As tpLoginDirectInfo
    Public clientInfo As tpClientInfo
    Public connectionID As Long
End Class

''' <summary>
''' 只能供达梦数据库使用,且表、字段必须为大写
''' </summary>
''' <remarks></remarks>
Public Class TableInfo
    Public TabName As String
    Public ColumnsName As String
End Class

Public Class cls4connect
    ''' <summary>
    ''' Unmounts the mapped server\esdb share, but only on NFS, when isInUpdateDb is False and
    ''' g_bUseRemote is set. Exit Try jumps past the Try block to the end of the Sub. Errors go to
    ''' the track log and are not rethrown, so a failed unmount never stops the caller.
    ''' </summary>
    Public Shared Sub DelMapDrive(ByVal sPwd As String, Optional ByVal isInUpdateDb As Boolean = False)
        If Not clsEnvironment.IsNFS() Then
            Return
        End If
        Try
            If isInUpdateDb Then Exit Try

            Dim ls As List(Of String) = New List(Of String)
            ls.Add(g_newConnState.server + "\esdb")
            If g_bUseRemote Then
                '从配置文件中找到设置路径，解密
                Dim opt = FileMappingOpts.FMO_DELETEREGISTRY Or FileMappingOpts.FMO_UPDATEPROFILE Or FileMappingOpts.FMO_FORCE_UNMAP Or FileMappingOpts.FMO_USER_ONLY
                For Each s As String In ls
                    ESFileUtils.FileUtils.ReadFile(New FileInfo(s)).UnMount(opt)
                Next
            End If
        Catch ex As Exception
            writeTrackErrorLog(ex, "func-DelMapDrive")
        End Try
    End Sub

    ''' <summary>
    ''' Same unmount for a caller-supplied path, skipped off NFS or when g_bUseRemote is not set.
    ''' Failures are only logged.
    ''' </summary>
    Public Shared Sub DelMapDrive(ByVal serverPath As String, ByVal sPwd As String)
        If Not clsEnvironment.IsNFS() Then
            Return
        End If

        Try
            If Not g_bUseRemote Then
                Exit Try
            End If

            Dim opt = FileMappingOpts.FMO_DELETEREGISTRY Or FileMappingOpts.FMO_UPDATEPROFILE Or FileMappingOpts.FMO_FORCE_UNMAP Or FileMappingOpts.FMO_USER_ONLY
            ESFileUtils.FileUtils.ReadFile(New FileInfo(serverPath)).UnMount(opt)
        Catch ex As Exception
            writeTrackErrorLog(ex, "func-DelMapDrive")
        End Try
    End Sub
    ' 获取映射得到的文件夹
    Public Shared Function GetMapDriveWhenUseOCX() As String
        ' Falls back to g_esDbDrive off NFS or without remote use. Otherwise it returns the drive
        ' that server\esdb is mapped to, and unlike DelMapDrive it lets any exception propagate.
        If Not clsEnvironment.IsNFS() Then
            Return g_esDbDrive
        End If

        Try
            If Not g_bUseRemote Then '不使用服务器的
                Return g_esDbDrive
            End If

            Dim f As New FileInfo(g_newConnState.server + "\esdb")
            Return ESFileUtils.FileUtils.ReadFile(f).DriveMapped()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class

Public Structure tpCloseSetting
    Public acceptWhenChangeAccount As Boolean
    Public showHintDlg As Boolean
    '是否在切换账号时确认
    Public acceptWhenClose As Boolean
    '是否在关闭时确认
    Public CacheQueryItems As Boolean
    '是否缓存查询通知单的查询条件
End Structure

Partial Public Class g_clientTool
    ''' <summary>
    ''' Dispatches a dialog outcome, and BaseDAL.instance.Setup runs first for every state.
    ''' saveTmpFileToLocal calls saveTmpToLocalAs when the operation came from an outer submenu and
    ''' saveTmpToLocal otherwise. readOnlyConfirm and unlisted states do nothing, and cancelCheckOut
    ''' throws NotSupportedException after reading the export-template default path.
    ''' </summary>
    Public Shared Sub ConfirmOpInDialog(ByVal setting As tpCloseSetting, ByVal dlgOpState As Integer, ByVal server As tpDlgOpInfo, ByVal userId As Integer)
        BaseDAL.instance.Setup()
        Select Case dlgOpState
            Case E_DlgOpStateTmpFileOp.saveTmpFileToLocal
                If server.isOutSubmenu Then
                    saveTmpToLocalAs(server.oParam, server.oRef, server.subType, True)
                Else
                    saveTmpToLocal(server.oParam, server.oRef, server.subType)
                End If
            Case E_DlgOpStateTmpFileOp.readOnlyConfirm
            Case E_DlgOpStateTmpFileOp.cancelCheckOut
                Dim sPwd = SettingXmlHelper.GetDftPath(CESEnum_pathType.ExportTmpPath)
                Throw New NotSupportedException("E_DlgOpStateTmpFileOp.cancelCheckOut")

        End Select
    End Sub

    ''' <summary>
    ''' Result of GetConnBaseInfo. support stays False unless that method finishes without an
    ''' exception, and appId and lang stay 0 when no recent cached value is found.
    ''' </summary>
    Public Class ConnBaseInfo
        Public appId As Integer
        Public support As Boolean
        Public lang As Integer

        Public Sub New()
            support = False
        End Sub
    End Class
    ''' <summary>
    ''' Recovers the app id and language from the last session. The ini values count only when
    ''' lastConnTime is later than svrTime by at most 14 whole days. TimeSpan.Days truncates, so 14
    ''' days 23 hours passes and 15 days fails, and an unparsable lastConnTime becomes
    ''' DateTime.MinValue, which never passes. The clsConnImportantInfo record is checked second
    ''' under the same rule and overrides the ini values when it qualifies. Errors are rethrown.
    ''' </summary>
    Public Shared Function GetConnBaseInfo() As ConnBaseInfo
        Dim ret As New ConnBaseInfo
        Dim dic As Dictionary(Of String, String)
        ' Both times start at the same fixed default, so when neither key is present lastConnTime
        ' is not later than svrTime and the ini values are ignored.
        Dim lastConnTime As DateTime = New Date(1970, 1, 1)
        Dim svrTime As DateTime = lastConnTime
        Dim sPath As String = g_sExePath + "ConnInfo"
        Dim pt As clientConnInfo
        Try
            If DirAndFileExists(sPath) Then
                dic = INI.INIHelper.GetModuleOptions(sPath, "baseinfo")
                If dic IsNot Nothing Then
                    If dic.ContainsKey("lastConnTime") Then
                        DateTime.TryParseExact(dic("lastConnTime"), "yyyyMMddHHmmss", Nothing, DateTimeStyles.None, lastConnTime)
                    End If

                    If dic.ContainsKey("svrTime") Then
                        DateTime.TryParseExact(dic("svrTime"), "yyyyMMddHHmmss", Nothing, DateTimeStyles.None, svrTime)
                    End If

                    If lastConnTime > svrTime AndAlso (lastConnTime - svrTime).Days <= 14 Then
                        If dic.ContainsKey("appid") AndAlso IsNumeric(dic("appid")) Then
                            ret.appId = CInt(dic("appid"))
                        End If
                        If dic.ContainsKey("lang") AndAlso IsNumeric(dic("lang")) Then
                            ret.lang = CInt(dic("lang"))
                        End If
                    End If
                End If
            End If

            pt = clsConnImportantInfo.getBaseInfo("client")
            If pt.lConnTime > DateTime.MinValue AndAlso pt.lConnTime > pt.lLastTime AndAlso (pt.lConnTime - pt.lLastTime).Days <= 14 Then
                ret.appId = pt.appId
                ret.lang = pt.lang
            End If
        Catch ex As Exception
            Throw ex
        End Try

        ret.support = True
        Return ret
    End Function


    ''' <summary>
    ''' Rewrites the ConnInfo file from scratch with only the baseinfo section, then mirrors appid,
    ''' lang and the same time to clsConnImportantInfo. lastConnTime becomes the later of the stored
    ''' value and Now, so setting the clock back does not move it backwards. svrTime is written as
    ''' given, and GetConnBaseInfo accepts the values while lastConnTime is at most 14 days after
    ''' it.
    ''' </summary>
    Public Shared Sub SetConnBaseInfo(ByVal appid As Integer, ByVal lang As Integer, ByVal svrTime As DateTime)
        Try
            Dim sPath As String = g_sExePath + "ConnInfo"
            Dim sList As List(Of String) = New List(Of String)
            Dim dic As Dictionary(Of String, String)
            Dim lastConnTime As DateTime = New Date(1970, 1, 1)
            Dim time As DateTime
            Dim sTime As String

            If DirAndFileExists(sPath) Then
                dic = INI.INIHelper.GetModuleOptions(sPath, "baseinfo")
                If dic IsNot Nothing Then
                    If dic.ContainsKey("lastConnTime") Then
                        DateTime.TryParseExact(dic("lastConnTime"), "yyyyMMddHHmmss", Nothing, DateTimeStyles.None, lastConnTime)
                    End If
                End If
            End If

            ' An unparsable stored time comes back from TryParseExact as DateTime.MinValue and
            ' lands here, so it is replaced by Now.
            If lastConnTime < New Date(1970, 1, 1) Then
                time = Now
            Else
                time = CType(IIf(lastConnTime > Now, lastConnTime, Now), DateTime)
            End If
            sTime = time.ToString("yyyyMMddHHmmss")

            sList.Add("[baseinfo]")
            sList.Add("appid" + "=" + appid.ToString)
            sList.Add("lang" + "=" + lang.ToString)
            sList.Add("lastConnTime" + "=" + sTime)
            sList.Add("svrTime" + "=" + svrTime.ToString("yyyyMMddHHmmss"))

            File.WriteAllLines(sPath, sList.ToArray)

            clsConnImportantInfo.setBaseInfo("client", appid, lang, time)
        Catch ex As Exception
            Throw ex

        End Try

    End Sub
    ''' <summary>自动更新前关闭</summary>
    Public Shared Function oleCloseBeforeUpdate(ByVal appid As Integer, Optional ByVal closeAll As Boolean = True) As Integer
        Return clsConstValue.OP_SUCCEED
    End Function

    ''' <summary>
    ''' Collects department ids from the cache file
    ''' &lt;g_esCachePath&gt;&lt;userid&gt;_&lt;lb&gt;.xml, returning an empty dictionary when the
    ''' file is absent. For lbr, jbr and ssbm it picks one Config, Notify or Apply element by rtId
    ''' plus rttId or stdId. It then reads create_depart_id from the matching Excel children, keyed
    ''' rttId_depart for lbr and lb_depart otherwise, skipping repeats. Any exception, such as an
    ''' absent parent element or a duplicate key in bm or dbmb, is caught, and whatever was gathered
    ''' so far is returned.
    ''' </summary>
    Public Shared Function GetParentDepartIdWithXml(ByVal userid As Integer, ByVal Type As String, ByVal rtId As Integer, ByVal rttId As Integer, ByVal lb As String, ByVal stdId As Integer) As Dictionary(Of String, String)
        Dim pXMLDoc As New XmlDocument()
        Dim pXMLRoot As XmlElement
        Dim node As XmlElement
        Dim listData As XmlNodeList
        Dim sPath As String = g_esCachePath + userid.ToString + "_" + lb + ".xml"
        Dim lst As New Dictionary(Of String, String)
        If Not DirAndFileExists(sPath) Then
            Return lst
        End If

        Try
            Dim excelNodes As XmlNodeList
            pXMLDoc.Load(sPath)
            pXMLRoot = pXMLDoc.DocumentElement
            Select Case Type
                Case "lbr", "jbr", "ssbm"
                    '人员类型: Config
                    Dim rtNode As XmlElement
                    Select Case Type
                        Case "lbr"
                            rtNode = pXMLRoot.SelectSingleNode("Config[@type_group_id='" + rtId.ToString + "' and @type_id='" + rttId.ToString + "']")
                        Case "jbr"
                            rtNode = pXMLRoot.SelectSingleNode("Notify[@notify_id='" + rtId.ToString + "' and @notify_type='" + rttId.ToString + "']")
                        Case Else
                            rtNode = pXMLRoot.SelectSingleNode("Apply[@apply_id='" + rtId.ToString + "' and @apply_type_id='" + stdId.ToString + "']")
                    End Select

                    Dim exlStr As String
                    If Type = "lbr" Then
                        exlStr = "Excel[@type_id='" + rttId.ToString + "']"
                    Else
                        exlStr = "Excel[@type_id='" + lb + "']"
                    End If

                    excelNodes = rtNode.SelectNodes(exlStr)
                    For Each xmlEle As XmlElement In excelNodes
                        Dim depart As String = xmlEle.GetAttribute("create_depart_id")

                        Select Case Type
                            Case "lbr"
                                If lst.Keys.Contains(rttId.ToString + "_" + depart) = False Then
                                    lst.Add(rttId.ToString + "_" + depart, depart)
                                End If
                            Case Else

                                Dim key = lb + "_" + depart
                                If lst.Keys.Contains(key) = False Then
                                    lst.Add(key, depart)
                                End If

                        End Select


                    Next

                Case "bm"
                    '部门类型: d?id类型id_部门id: Xml
                    '       e?id类型id_部门id: Xml
                    excelNodes = pXMLRoot.SelectNodes("Xml[starts-with(@key,'d" + lb + "_')]")
                    For Each xmlEle As XmlElement In excelNodes
                        Dim key As String = xmlEle.GetAttribute("key")
                        ' For key "d5_12" the depart is "12", the text after the first underscore,
                        ' and both "d5_12" and its e-prefixed twin "e5_12" are added.
                        Dim depart As String = key.Remove(0, key.IndexOf("_") + 1)
                        lst.Add(key, depart)
                        lst.Add("e" + key.Substring(1), depart)
                    Next

                Case "dbmb" '达梦各类型模板列表: Xml, Attribute type_group
                    '       excel: sheet(type_group=15)可直接弃用而不使用，因为出现过多个sheet，后面的覆盖前面的时列表没有及时更新类似问题
                    'sheet: Excel
                    '       type_group='15' type_id='1': Sheet
                    excelNodes = pXMLRoot.SelectNodes("type_group")
                    ' Each type_group element's type_group attribute serves as both key and value.
                    ' A repeated value makes Add throw and ends the loop through the Catch.
                    For Each xmlEle As XmlElement In excelNodes
                        Dim rt_id As String = xmlEle.GetAttribute("type_group")
                        lst.Add(rt_id, rt_id)
                    Next
                Case Else

            End Select

        Catch ex As Exception
            Return lst
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Reports whether any top-level element of the _dps cache file named from
    ''' g_newConnState.clientInfo.userId has an original-file-name attribute equal to oriFileName.
    ''' The loop keeps going after a match. A non-element child such as a comment makes the cast
    ''' fail, which the Catch turns into False.
    ''' </summary>
    Public Shared Function isEleExistInXml(ByVal oriFileName As String) As Boolean
        Dim result As Boolean = False
        '先定文件存在才判断
        Dim sPath As String = g_esCachePath + g_newConnState.clientInfo.userId.ToString + "_dps.xml"
        If Not DirAndFileExists(sPath) Then Return result
        Try
            Dim xmlDoc As New XmlDocument()
            Dim xmlRoot As XmlElement
            Dim xmlNodeList As XmlNodeList
            Dim xmlNode As XmlNode
            xmlDoc.Load(sPath)
            xmlRoot = xmlDoc.DocumentElement '根节点\?

            xmlNodeList = xmlRoot.ChildNodes
            For Each xmlNode In xmlNodeList
                If CType(xmlNode, XmlElement).GetAttribute(XmlParser.XN_ORIFILENAME) = oriFileName Then
                    result = True
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sends text to the g_monitorMsg delegate and logs it, but only when the delegate exists and
    ''' g_bMonitorMsg is on. Without g_monitorFile, writeStringLog gets a millisecond timestamp and
    ''' "monitor.log". With it, writeStringLog gets the monitor file and a $-prefixed timestamp.
    ''' </summary>
    Public Shared Sub MonitorMsg(ByVal text As String, Optional ByVal sPlugin As String = "core")
        If Not g_monitorMsg Is Nothing AndAlso g_bMonitorMsg Then
            g_monitorMsg.Invoke(text, sPlugin)

            If g_monitorFile Is Nothing Then
                writeStringLog(g_sExePath + "InstallLog", text, DateTime.Now.ToString("yyyyMMddHHmmssfff"), "monitor.log")
            Else
                writeStringLog(g_sExePath + "InstallLog", text, g_monitorFile, "$" + DateTime.Now.ToString("yyyyMMddHHmmssfff"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each of these three security helpers calls SecurityManager.instance.Setup before delegating
    ''' to the business layer.
    ''' </summary>
    Public Shared Function AuthenticUserLogin(ByVal loginName As String, ByVal password As String) As String
        SecurityManager.instance.Setup()
        Dim oResultPackage = SecurityBP.instance.AuthenticUserLogin(loginName, password)
        Return oResultPackage
    End Function

    Public Shared Function FingerprintAuthenticUserLogin(ByVal sIdNo As String, ByVal data As Byte(), ByVal isReg As Boolean) As ResultPackage(Of QueryResult)
        SecurityManager.instance.Setup()
        Return UserBP.instance.FingerprintLogin(sIdNo, data, isReg)
    End Function

    Public Shared Sub ReleaseMulServerPool(ByVal connID As Integer)
        SecurityManager.instance.Setup()
        SecurityBP.instance.releaseMulServerPool(connID)
    End Sub
End Class

Namespace ConnectClience
    Public Class ConnectClienceGate
        Public Shared Function CheckServerValidate(ByVal userId As Integer, ByVal ClientInfo As tpClientInfo) As Boolean

        End Function

        Public Shared Function GetCloseConfig(ByVal userId As Integer) As CloseSetting

        End Function
        Public Shared Sub SaveCloseConfig(ByVal userId As Integer, ByVal closeSetting As CloseSetting)
        End Sub

        Public Shared Sub SaveStdListTreeExpandStatus(ByVal userId As Integer, ByVal stdId As Integer, ByVal status As Integer)

        End Sub
        Public Shared Sub DeleteStdListData()

        End Sub

        Public Shared Function GetStdListTreeExpandStatus(ByVal userId As Integer, ByVal stdId As Integer) As Integer

        End Function

        Public Shared Sub SaveNavgSplitterDistance(ByVal distance As Integer)

        End Sub
        Public Shared Function LoadNavgSplitterDistance() As Integer

        End Function
        Public Shared Function GetFlbrSearchRmb(ByVal userId As Integer, ByVal repTypeId As Integer) As Integer

        End Function

        Public Shared Sub SaveFlbrSearchRmb(ByVal userId As Integer, ByVal repTypeId As Integer, ByVal isRmb As Integer)

        End Sub

        Public Shared Sub DeleteCommonDialogData()

        End Sub

        Public Shared Sub DeleteConnInfoData()

        End Sub
        Public Shared Sub SaveReportCreateDstDepart(ByVal userId As Integer, ByVal replateTypeId As Integer, ByVal departId As Integer)

        End Sub

        ''' <summary>
        ''' Forwards to clsEnvironment. path is ByVal, so anything the callee writes to it does not
        ''' reach this method's caller.
        ''' </summary>
        Public Shared Function GetDefaultEditor(ByVal path As String) As String
            Return clsEnvironment.GetDefaultEditor(path)
        End Function
        Public Shared Sub SaveDefaultEditor(ByVal name As String, ByVal path As String)
            clsEnvironment.SaveDefaultEditor(name, path)
        End Sub
    End Class
End Namespace
