' Loads and saves folder access rules and repository manager lists, holding DmAuth items in a
' Bos-based list and talking to the database through m_oDba or a caller-supplied accessor. Readers
' query a view filtered by folder, repository or user, build one DmAuth per row with
' SetPropFromRs, and resolve department ids to names for rules whose scope is an explicit
' department set. Save replaces a folder's rules wholesale: it deletes the old rows, updates the
' folder's INHERIT_SUPER flag, gives new items ids through GetAuthIds and inserts the list. Each
' Friend method resets m_err first and reports failure by returning False after passing the cause
' to m_err.
Imports System.Runtime.InteropServices
Imports CLDBCommon
Public Class DmAuthList
    Inherits Bos(Of DmAuth)

    Private m_bIsInheritance As Boolean = False
    ''' <summary>
    ''' Both constructors set m_bCanFindByKey after base construction; this overload passes no
    ''' connection state.
    ''' </summary>
    Public Sub New()
        MyBase.New (False, False)
        m_bCanFindByKey = True
    End Sub

    ''' <summary>
    ''' Passes connState and the optional otherDb through to the base, with the same two False flags
    ''' as the parameterless overload.
    ''' </summary>
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.new(connState, otherDb, False, False)
        m_bCanFindByKey = True
    End Sub

    Public Property isInheritance() As Boolean
        Get
            Return m_bIsInheritance
        End Get
        Set(ByVal value As Boolean)
            m_bIsInheritance = value
        End Set
    End Property


    ''' <summary>
    ''' Appends one DmAuth per row of the folder's rule view; with getInheritanceAuth the
    ''' ES_V_DMAUTH_ALL view is read instead of ES_V_DMAUTH. An empty result counts as success with
    ''' nothing added.
    ''' </summary>
    Friend Function GetAllOnDesign(folderId As Integer, Optional getInheritanceAuth As Boolean = False) As Boolean
        Try
            m_err.Reset()
            Dim auth As DmAuth

            Dim params As New CLDBCommon.cESParams
            Dim j = -1
            Dim sSql, whereFld As String
            sSql = ""
            Dim rs As CLDBCommon.IESRecordset = Nothing

            j += 1
            params.SetInt(j, "FOLDER_ID", folderId)
            Dim dmAuth_ As String
            dmAuth_ = IIf(getInheritanceAuth, "ES_V_DMAUTH_ALL", "ES_V_DMAUTH")
            rs = m_oDba.SelectTable(dmAuth_, , params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False

            If rs.rowCount = 0 Then Return True

            Dim lastFolderId As Integer
            whereFld = ""
            lastFolderId = 0
            Do While Not rs.eof
                If lastFolderId = 0 Then
                    lastFolderId = rs.fieldsInt("FOLDER_ID")
                End If

                ' Each row gets a fresh DmAuth filled from the current record, so items never
                ' share state.
                auth = New DmAuth(0, 0, 0, 0, 0, 0, "")
                auth.SetPropFromRs(rs)
                ' Only scopes that name explicit departments need deptNames; the four whole-tree
                ' scopes listed here have no id list to resolve. A GetDeptNames failure ends the
                ' load early, leaving the items already appended in the list.
                If auth.deptScope <> eDmDeptScope.kAllSeneiorDepts And
                    auth.deptScope <> eDmDeptScope.kAllSubDepts And
                    auth.deptScope <> eDmDeptScope.kAllDepts And
                    auth.deptScope <> eDmDeptScope.kAllHigherDepts Then
                    If Not String.IsNullOrEmpty(auth.deptIds) Then
                        If Not GetDeptNames(auth.deptIds, auth.deptNames) Then Return False
                    End If
                End If
                Me.Add(auth)
                rs.MoveNext()
            Loop

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmAuthListFnGetAllOnDesign, ex.Message)
        End Try
        Return False
    End Function  'GetAllOnDesign

    '得到指定文件夹的所有管理用户
    Friend Function GetManagerAuth(folderId As Integer) As Boolean
        Try
            m_err.Reset()
            ' The list is emptied first so it holds only this folder's manager rows; the distinct
            ' * column list drops duplicate rows the view may return.
            Me.Clear()

            Dim params As New CLDBCommon.cESParams
            Dim j = -1
            Dim sSql, whereFld As String
            sSql = ""
            Dim rs As CLDBCommon.IESRecordset = Nothing

            j += 1
            params.SetInt(j, "FOLDER_ID", folderId)
            rs = m_oDba.SelectTable("ES_V_DMMANAGE_FOLDER_RW", "distinct *", params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False

            If rs.rowCount = 0 Then Return True

            Dim auth As DmAuth
            Dim lastFolderId As Integer
            auth = Nothing
            whereFld = ""
            lastFolderId = 0

            Do While Not rs.eof
                If lastFolderId = 0 Then
                    lastFolderId = rs.fieldsInt("FOLDER_ID")
                End If
                auth = New DmAuth(0, 0, 0, 0, 0, 0, "")
                auth.SetPropFromRs(rs)
                ' Only three scopes are skipped here, so a kAllHigherDepts rule with ids also gets
                ' its department names resolved.
                If auth.deptScope <> eDmDeptScope.kAllSeneiorDepts And
                    auth.deptScope <> eDmDeptScope.kAllSubDepts And
                    auth.deptScope <> eDmDeptScope.kAllDepts Then
                    If Not String.IsNullOrEmpty(auth.deptIds) Then
                        If Not GetDeptNames(auth.deptIds, auth.deptNames) Then Return False
                    End If
                End If

                Me.Add(auth)
                rs.MoveNext()
            Loop

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As System.Exception
            m_err.SetError(20300, ex.Message)
        End Try
        Return False
    End Function  'GetManagerAuth


    '查询用户对某个文件夹的使用权限
    Friend Function GetFolderUseAuth(ByRef useAuth As DmFolderUseAuth, userId As Integer, folderId As Integer) As Boolean
        Try
            m_err.Reset()
            Me.Clear()
            ' Starting from all-false rights means a user with no matching row ends up with no R,
            ' W or M access while the call still succeeds.
            useAuth.Init(False, False, False)

            Dim params As New CLDBCommon.cESParams
            Dim j = -1
            Dim sSql As String
            sSql = ""
            Dim rs As CLDBCommon.IESRecordset = Nothing

            j += 1
            params.SetInt(j, "USER_ID", userId)
            j += 1
            params.SetInt(j, "FOLDER_ID", folderId)
            ' Only the R, W and M columns are selected, joined into the column list "R,W,M",
            ' filtered by both user and folder.
            rs = m_oDba.SelectTable("ES_V_DMFOLDER_WITHAUTH", Join({"R", "W", "M"}, ","), params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False

            If rs.rowCount = 0 Then Return True

            ' If the view returns several rows, only the current (first) one sets useAuth.
            useAuth.SetPropFromRs(rs)
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmAuthListFnFnGetFolderUseAuth, ex.Message)
        End Try
        Return False
    End Function  'GetFolderUseAuth


    '保存文件夹权限设定
    '导出配置文件需要使用dba参数，inherit_Super为继承上级文件夹权限的标识
    Friend Function Save(folderId As Integer, Optional dba As IDBAccessor = Nothing, Optional inherit_Super As Integer = 0) As Boolean
        ' Commit ownership: when no accessor is passed the method works on m_oDba and commits
        ' itself; a caller that passes dba keeps the commit for its own transaction.
        Dim bCommitTrans As Boolean = dba Is Nothing
        Try
            m_err.Reset()

            If dba Is Nothing Then dba = m_oDba
            Dim DeleteParams As New CLDBCommon.cESParams
            DeleteParams.SetInt(0, "FOLDER_ID", folderId)

            ' Old rules for the folder are removed first whatever the list holds, so Save is a
            ' full replacement rather than a merge.
            If Not dba.DeleteTable("ES_DMAUTH", DeleteParams) Then
                m_err.CheckExecIsOk(dba)
                Return False
            End If
            ' An empty list means the folder keeps no rules of its own: INHERIT_SUPER is set to
            ' the caller's value (0 by default) and the insert is skipped by jumping to the
            ' commit.
            If Me.Count = 0 Then
                Dim updateNewParams As New CLDBCommon.cESParams
                Dim updateCondParams As New CLDBCommon.cESParams

                updateNewParams.SetInt(0, "INHERIT_SUPER", inherit_Super)
                updateCondParams.SetInt(0, "FOLDER_ID", folderId)
                If Not dba.UpdateTable("ES_DMFOLDER", updateNewParams, updateCondParams) Then
                    m_err.CheckExecIsOk(dba)
                    Return False
                End If
                GoTo L_CommitTrans
            End If

            Dim updateNewParams1 As New CLDBCommon.cESParams
            Dim updateCondParams1 As New CLDBCommon.cESParams

            ' Once explicit rules exist the folder is marked as not inheriting, whatever
            ' inherit_Super says.
            updateNewParams1.SetInt(0, "INHERIT_SUPER", 0)
            updateCondParams1.SetInt(0, "FOLDER_ID", folderId)
            If Not dba.UpdateTable("ES_DMFOLDER", updateNewParams1, updateCondParams1) Then
                m_err.CheckExecIsOk(dba)
                Return False
            End If

            ' Ids must be assigned before the parameters are built, since AUTH_ID is written for
            ' every item.
            If Not GetAuthIds() Then
                Return False
            End If
            Dim idx, j As Integer
            idx = -1
            j = 0
            Dim params As New CLDBCommon.cESParams
            For j = 0 To Count - 1
                ' Each item is stamped with folderId, then the column index restarts at 0 so every
                ' item fills the same nine slots, AUTH_ID through W; the booleans r and w are
                ' stored as 1 or 0.
                With Me(j)
                    .folderId = folderId
                    idx = -1
                    idx = idx + 1
                    params.SetInt(idx, "AUTH_ID", .authId)
                    idx = idx + 1
                    params.SetInt(idx, "FOLDER_ID", .folderId)
                    idx = idx + 1
                    params.SetInt(idx, "USER_OR_ROLE", .userOrRole)
                    idx = idx + 1
                    params.SetInt(idx, "USER_ID", .userId)
                    idx = idx + 1
                    params.SetInt(idx, "ROLE_ID", .roleId)
                    idx = idx + 1
                    params.SetInt(idx, "DEPT_SCOPE", .deptScope)
                    idx = idx + 1
                    params.SetText(idx, "DEPT_IDS", .deptIds)
                    idx = idx + 1
                    params.SetInt(idx, "R", IIf(.r, 1, 0))
                    idx = idx + 1
                    params.SetInt(idx, "W", IIf(.w, 1, 0))
                End With
            Next

            If Not dba.InsertTable("ES_DMAUTH", params) Then '为了记数
                m_err.CheckExecIsOk(dba)
                Return False
            End If

L_CommitTrans:
            ' Both the empty and the non-empty path arrive here; a failed commit is reported like
            ' any other database error.
            If bCommitTrans Then
                If Not dba.CommitTrans Then
                    m_err.CheckExecIsOk(dba)
                    Return False
                End If
            End If
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmAuthListFnSave, ex.Message)
        End Try
        Return False
    End Function  'Save


    '保存文件库的管理人员
    Friend Function SaveManager(
            repositoryId As Integer,
            userIds As String,
            Optional dba As CLDBCommon.IDBAccessor = Nothing
            ) As Boolean
        ' Same commit ownership as Save: the commit runs only when the method fell back to m_oDba.
        Dim bCommitTrans As Boolean = dba Is Nothing
        Try
            m_err.Reset()

            If dba Is Nothing Then dba = m_oDba

            ' An empty id string is rejected before the delete, so no manager rows are removed for
            ' empty input.
            If String.IsNullOrEmpty(userIds) Then
                m_err.SetError(-1, ResourceExternal.LoadResString("R1000"), ToString)
                Return False
            End If
            Dim deleteParams As New CLDBCommon.cESParams()
            deleteParams.SetInt(0, "REPOSITORY_ID", repositoryId)

            If Not dba.DeleteTable("ES_DMMANAGE", deleteParams) Then '全部清除
                m_err.CheckExecIsOk(dba)
                Return False
            End If

            Dim idx, j As Integer
            idx = -1
            j = 0
            Dim insertParams As New CLDBCommon.cESParams

            ' Each comma-separated entry becomes one REPOSITORY_ID and USER_ID pair; CInt throws
            ' on a non-numeric entry such as "4,x", and the generic catch then returns False.
            Dim managerIds As String() = Split(userIds, ",")
            For j = 0 To managerIds.Length - 1
                idx = -1
                idx = idx + 1
                insertParams.SetInt(idx, "REPOSITORY_ID", repositoryId)
                idx = idx + 1
                insertParams.SetInt(idx, "USER_ID", CInt(managerIds(j)))
            Next

            If Not dba.InsertTable("ES_DMMANAGE", insertParams) Then '为了记数
                m_err.CheckExecIsOk(dba)
                Return False
            End If

            If bCommitTrans Then
                If Not dba.CommitTrans Then
                    m_err.CheckExecIsOk(dba)
                    Return False
                End If
            End If

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmAuthListFnSaveManager, ex.Message)
        End Try
        Return False
    End Function  'SaveManager


    '获得文件库的管理人员
    Friend Function GetManager(repositoryId As Integer, ByRef userIds As String, ByRef userNames As String) As Boolean
        Try
            m_err.Reset()
            Me.Clear()
            ' Both ByRef strings are cleared first, so a repository without managers yields two
            ' empty strings and True.
            userIds = ""
            userNames = ""
            Dim params As New CLDBCommon.cESParams
            Dim j = -1
            j += 1
            params.SetInt(j, "REPOSITORY_ID", repositoryId)
            Dim sSql As String
            sSql = ""
            Dim rs As CLDBCommon.IESRecordset = Nothing
            rs = m_oDba.SelectTable("ES_V_DMMANAGE", , params)
            If Not m_err.CheckExecIsOk(m_oDba) Then Return False

            If rs.rowCount = 0 Then Return True

            ' Ids and names are appended in the same pass, so both lists follow the same row order
            ' from the view.
            Do While Not rs.eof
                PubFunc.AppItemToList(rs.fieldsInt("USER_ID"), userIds, ",")
                PubFunc.AppItemToList(rs.fieldsText("USER_NAME"), userNames, ",")
                rs.MoveNext()
            Loop

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As System.Exception
            m_err.SetError(kCesErrDmAuthListFnGetManager, ex.Message)
        End Try
        Return False
    End Function  'GetManager


    '根据部门标识取得部门名称
    Private Function GetDeptNames(ids As String, ByRef names As String) As Boolean
        ' names is cleared first, so on a failed query the caller sees an empty string.
        names = ""
        Dim rs As CLDBCommon.IESRecordset
        Dim params As New CLDBCommon.cESParams
        Dim deptNameList As String
        Dim idList As New List(Of String)
        ' Only entries that parse as integers are kept, re-rendered from the parsed value; for "
        ' 3, x,7" the IN list becomes 3,7, so only integer text reaches the concatenated SQL.
        For Each id As String In Split(ids, ",")
            Dim deptId As Integer
            If Integer.TryParse(Trim(id), deptId) Then idList.Add(deptId.ToString())
        Next
        Dim sSql As String = "select deptName from ES_Dept where deptId in (" & String.Join(",", idList) & ")"
        rs = m_oDba.ExecQuery(sSql, params)
        If Not m_err.CheckExecIsOk(m_oDba) Then Return False

        deptNameList = ""
        ' Names are joined with commas in whatever order the query returns rows, which need not
        ' follow the order of ids.
        Do While Not rs.eof
            PubFunc.AppItemToList(rs.fieldsText(0), deptNameList, ",")
            rs.MoveNext()
        Loop
        names = deptNameList
        Return True
    End Function  'GetDeptNames


    '为新的权限分配标识
    Private Function GetAuthIds() As Boolean
        ' Two passes: count items whose authId is 0, reserve that many consecutive ids with one
        ' GetSysId call, then hand them out in list order. For authIds 5,0,9,0 and startId 100 the
        ' list becomes 5,100,9,101; items that already have an id keep it.
        Dim i, startId, offset As Integer
        Dim newCount As Integer = 0
        i = 0
        For i = 0 To Count - 1
            If Me(i).authId = 0 Then
                newCount += 1
            End If
        Next
        ' With no new items, no ids are reserved and the sequence is left untouched.
        If newCount = 0 Then Return True

        startId = Me.DBPub.GetSysId(m_oDba, CESENUM_SYSID.SysIdAuthId, newCount)
        If Not m_err.CheckExecIsOk(Me.DBPub) Then Return False

        offset = 0
        For i = 0 To Count - 1
            If Me(i).authId = 0 Then
                Me(i).authId = startId + offset
                offset += 1
            End If
        Next
        Return True
    End Function  'GetAuthIds

End Class
