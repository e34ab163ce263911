' Records operation logs for document-management objects and queries them back. DmLog holds one
' header (session, user, function name, description) and a list of DmLogDetail rows. NewLog or the
' constructor fills the header, and NewLog also appends a detail. Save writes the header to
' ES_DMLOG, writes the details to ES_DMLOG_DETAIL, adds one system log entry per detail, then
' commits. SaveNewLog runs NewLog and Save in one call. DmLogs is separate: it runs a paged query
' joining ES_DMLOG and ES_DMLOG_DETAIL for one repository, folder or document.
Imports System.Runtime.InteropServices
Imports ESCore
Imports CLDBCommon

Namespace ESDm


''' <summary>
''' 对象操作日志
''' </summary>
''' <remarks></remarks>
Public Class DmLog
    Inherits Bos(Of DmLogDetail)

    ''' <summary>
    ''' Empty until SaveMaster assigns a new system id; a value that is already set is inserted as
    ''' given.
    ''' </summary>
    Private mLogId As String = "" 'logId
    ''' <summary>
    ''' mSesId, mUserId, mUserName and mAppNo are overwritten from the connection's login info at
    ''' the start of SaveMaster, so values passed in through Init never reach the database.
    ''' </summary>
    Private mSesId As String = ""
    Private mDesc As String = ""
    Private mUserId As Integer = 0
    Private mUserName As String = ""
    ''' <summary>
    ''' mUserLogin, mOpTime, mComputer and mIp are only stored by Init. SaveMaster fills those
    ''' columns from the session log row and the database clock instead.
    ''' </summary>
    Private mUserLogin As String = ""
    Private mOpTime As DateTime = #1/1/1900#
    Private mComputer As String = ""
    Private mIp As String = ""
    Private mAppNo As Integer = 0

    Private mFuncName As String = "" 'funcName

    Public Sub New(ByVal inMC As CESTypeConnState, Optional ByVal objPath As String = "")
        MyBase.New(inMC, objPath)
    End Sub

    Public Sub New(Optional ByVal func_name As String = "", Optional ByVal desc As String = "", Optional ByVal log_id As String = "",
                   Optional ByVal ses_id As String = "", Optional ByVal user_id As Integer = 0, Optional ByVal user_name As String = "",
                   Optional ByVal user_login As String = "", Optional ByVal op_time As Date = #1/1/1900#, Optional ByVal computer As String = "",
                   Optional ByVal ip As String = "", Optional ByVal app_no As Integer = 0)
        MyBase.New()
        Init(func_name, desc, log_id, ses_id, user_id, user_name, user_login, op_time, computer, ip, app_no)
    End Sub

    ''' <summary>
    ''' Replaces every header field. Arguments left out fall back to their defaults, so a partial
    ''' call also clears the remaining fields.
    ''' </summary>
    Public Sub Init(Optional ByVal func_name As String = "", Optional ByVal desc As String = "", Optional ByVal log_id As String = "",
                    Optional ByVal ses_id As String = "", Optional ByVal user_id As Integer = 0, Optional ByVal user_name As String = "",
                    Optional ByVal user_login As String = "", Optional ByVal op_time As Date = #1/1/1900#, Optional ByVal computer As String = "",
                    Optional ByVal ip As String = "", Optional ByVal app_no As Integer = 0)
        mLogId = log_id
        mSesId = ses_id
        mDesc = desc
        mUserId = user_id
        mUserName = user_name
        mUserLogin = user_login
        mOpTime = op_time
        mComputer = computer
        mIp = ip
        mAppNo = app_no

        mFuncName = func_name

    End Sub

    Public Sub NewLog(Optional ByVal func_name As String = "", Optional ByVal desc As String = "", _
                      Optional ByVal object_id As Integer = 0, Optional object_type As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow,
                      Optional op_type As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow,
                      Optional op_spec As String = "", Optional ByVal repository_id As Integer = 0, Optional ByVal path_id As String = "",
                      Optional content As String = "", Optional ByVal doc_revision As Integer = 0)
        ' Only the function name and description are passed, so the log id and the other header
        ' fields return to their defaults, and SaveMaster will generate a fresh id.
        Init(func_name, desc)

        ' The detail is appended without clearing earlier ones, so repeated NewLog calls before
        ' Save accumulate details. Its number 1 is replaced when SaveDetails renumbers the list.
        Add(New DmLogDetail("", 1, object_id, object_type, op_type, op_spec, repository_id, path_id, content, doc_revision))
    End Sub

    Public Function SaveNewLog(Optional ByVal func_name As String = "", Optional ByVal desc As String = "", _
                      Optional ByVal object_id As Integer = 0, Optional object_type As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow,
                      Optional op_type As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow,
                      Optional op_spec As String = "", Optional ByVal repository_id As Integer = 0, Optional ByVal path_id As String = "",
                      Optional content As String = "", Optional ByVal doc_revision As Integer = 0) As Boolean
        Try
            m_err.Reset()

            NewLog(func_name, desc, object_id, object_type, op_type, op_spec, repository_id, path_id, content, doc_revision)

            ' Save records its own errors in m_err, so this line only passes the failure on.
            If Not Save() Then
                Return False
            End If

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20101, ex.Message)
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Header, details and system log all go through the same accessor m_oDba, then the work is
    ''' committed. Any failing step before the commit returns False.
    ''' </summary>
    Public Function Save() As Boolean
        Dim dba As IDBAccessor

        Try
            m_err.Reset()

            dba = m_oDba
            ' The order matters: SaveMaster settles LOG_ID, generating it if empty, and
            ' SaveDetails then writes the detail rows under that same id.
            If Not SaveMaster(dba) Then
                Return False
            End If

            If Not SaveDetails(dba) Then
                Return False
            End If

            ' SaveSysLog returns nothing, so the result depends only on the header, the details
            ' and the commit.
            SaveSysLog(dba)

            ' A failed commit is reported through m_err using the accessor's own error state.
            If Not dba.CommitTrans() Then
                m_err.CheckExecIsOk(m_oDba)
                Return False
            End If

            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20101, ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' 保存主类
    ''' </summary>
    ''' <param name="inDba"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveMaster(ByVal inDba As IDBAccessor) As Boolean
        Dim strSql As String
        Dim lParamIdx As Integer
        Dim oParams As cESParams

        'Log_id传入，需要校验是否已经存在，此时需要锁定
        '1、有些操作可能会插入一条空的执行中日志，以显示在日志列表中，此时会有LogId
        '2、也可以自动处理，需要检查LogId不为空，而此时的LogId就是空的

        mSesId = m_oConnState.loginInfo.sesId
        mUserId = m_oConnState.loginInfo.userId
        mUserName = m_oConnState.loginInfo.userName
        mAppNo = m_oConnState.loginInfo.appNo

        ' A caller that inserted an in-progress log beforehand keeps its LogId. Otherwise a new id
        ' is drawn from the system id generator, and a failure there stops the save before any
        ' insert runs.
        If String.IsNullOrEmpty(mLogId) Then
            mLogId = DBPub.GetSysId_s(m_oDba, CESENUM_SYSID.kSysIdLogId)
            If Not m_err.CheckExecIsOk(DBPub.err) Then
                Return False
            End If
        End If

        strSql = ""

        strSql = "insert into ES_DMLOG"
        strSql = strSql + " ("
        strSql = strSql + Join(New String() {"LOG_ID", "SES_ID", "LOG_DESC", "USER_ID", "USER_NAME", "USER_LOGIN", "OP_TIME", "COMPUTER", _
                                             "IP", "APP_NO", "FUNC_NAME"}, ",")
        strSql = strSql + ") "
        ' The select list mixes bound values with columns of the session log row. LOG_ID, SES_ID,
        ' LOG_DESC, USER_ID and USER_NAME come from parameters, and USER_LOGIN, COMPUTER and IP
        ' come from ES_SesLog. OP_TIME comes from the database's current-time function, and APP_NO
        ' and FUNC_NAME come from parameters. If no ES_SesLog row matches the session id, the
        ' insert writes no header row.
        strSql = strSql + " select  "
        strSql = strSql + Join(New String() {"?", "?", "?", "?", "?", "UserLogin", DBPub.SqlFuncDateTime(inDba.DBMSType), "Computer", "IP", "?",
                                             "?"}, ",")
        strSql = strSql + " from ESSystem..ES_SesLog"
        strSql = strSql + " where sesId=?"

        ' ESSystem..ES_SesLog is SQL Server's database..table form; every other DBMS type gets
        ' ESSystem.ES_SesLog.
        If inDba.DBMSType <> DBMSTypes.kDbmsMsSqlsvr Then
            strSql = strSql.Replace("ESSystem..", "ESSystem.")
        End If

        lParamIdx = -1

        oParams = New cESParams()
        ' Parameters are positional and must follow the placeholder order above. That means the
        ' seven select-list values come first, then SES_ID again for the where clause, eight in
        ' total.
        With oParams
            lParamIdx += 1
            .SetText(lParamIdx, "LOG_ID", mLogId)

            lParamIdx += 1
            .SetText(lParamIdx, "SES_ID", mSesId)

            lParamIdx += 1
            .SetText(lParamIdx, "LOG_DESC", mDesc)

            lParamIdx += 1
            .SetInt(lParamIdx, "USER_ID", mUserId)

            lParamIdx += 1
            .SetText(lParamIdx, "USER_NAME", mUserName)

            lParamIdx += 1
            .SetInt(lParamIdx, "APP_NO", mAppNo)

            lParamIdx += 1
            .SetText(lParamIdx, "FUNC_NAME", Me.mFuncName)

            lParamIdx += 1
            .SetText(lParamIdx, "SES_ID", mSesId)

        End With

        If Not inDba.ExecSql(strSql, oParams) Then
            m_err.CheckExecIsOk(inDba)
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' 磁盘配额的操作日志，也同时放入系统日志
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveSysLog(ByVal inDba As IDBAccessor)
        Dim logRepo As ESLogRepo
        Dim detail As DmLogDetail

        ' No system log is written when the detail list is missing or empty.
        If Not (List Is Nothing) Then
            If List.Count = 0 Then
                Return
            End If

            logRepo = New ESLogRepo
            logRepo.Connect(m_oConnState)

            ' Each detail yields one system log entry built from the header's function name, the
            ' detail's opSpec, the DM application number and the operate log type. The entry is
            ' written through the same accessor as the DM log rows.
            For Each detail In List
                logRepo.Add(New ESLogItem(Me.mFuncName, detail.opSpec, CESEnum_AppNo.kAppNoDm, CESEnum_LogType.kLogTypeOperate, ""), inDba)
            Next
        End If
    End Sub

    ''' <summary>
    ''' 保存从属表
    ''' </summary>
    ''' <param name="inDba"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveDetails(ByVal inDba As IDBAccessor) As Boolean
        Dim lParamIdx As Integer
        Dim oParams As cESParams

        lParamIdx = -1

        Dim i As Integer = 0
        Dim oDetail As DmLogDetail
        oParams = New cESParams()
        ' Details are renumbered in list order starting at 1, so three details get LOG_NO 1, 2 and
        ' 3 whatever numbers they were created with.
        For Each oDetail In List
            i += 1
            oDetail.logNo = i

            ' Each pass sets slots 0 to 9 of the one shared parameter set. LOG_ID is taken from
            ' the header's mLogId, not from the detail's logId.
            lParamIdx = -1
            With oParams
                lParamIdx += 1
                .SetText(lParamIdx, "LOG_ID", mLogId)

                lParamIdx += 1
                .SetInt(lParamIdx, "LOG_NO", oDetail.logNo)

                lParamIdx += 1
                .SetInt(lParamIdx, "OBJECT_ID", oDetail.objectId)

                lParamIdx += 1
                .SetInt(lParamIdx, "OBJECT_TYPE", oDetail.objectType)

                lParamIdx += 1
                .SetInt(lParamIdx, "OP_TYPE", oDetail.opType)

                lParamIdx += 1
                .SetText(lParamIdx, "OP_SPEC", oDetail.opSpec)

                lParamIdx += 1
                .SetInt(lParamIdx, "REPOSITORY_ID", oDetail.repositoryId)

                lParamIdx += 1
                .SetText(lParamIdx, "PATH_ID", oDetail.pathId)

                lParamIdx += 1
                .SetText(lParamIdx, "CONTENT", oDetail.content)

                lParamIdx += 1
                .SetInt(lParamIdx, "DOC_REVISION", oDetail.docRevision)

            End With

        Next

        ' A single InsertTable call after the loop writes ES_DMLOG_DETAIL from that parameter set.
        If Not inDba.InsertTable("ES_DMLOG_DETAIL", oParams) Then
            m_err.CheckExecIsOk(inDba)
            Return False
        End If

        Return True
    End Function

End Class


''' <summary>
''' One detail row of a DmLog. Its public fields match the ES_DMLOG_DETAIL columns that SaveDetails
''' binds, except logId, which SaveDetails does not read.
''' </summary>
Public Class DmLogDetail
    Inherits Bo

    Public logId As String = "" 'logId
    Public logNo As Integer = 0
    Public objectId As Integer = 0
    Public objectType As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow
    Public opType As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow
    Public opSpec As String = ""
    Public repositoryId As Integer = 0
    Public pathId As String = ""
    Public content As String = ""
    Public docRevision As Integer = 0

    Public Sub New(Optional ByVal log_id As String = "", Optional ByVal log_no As Integer = 0,
                   Optional ByVal object_id As Integer = 0, Optional object_type As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow,
                      Optional op_type As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow,
                      Optional op_spec As String = "", Optional ByVal repository_id As Integer = 0, Optional ByVal path_id As String = "",
                      Optional content As String = "", Optional ByVal doc_revision As Integer = 0)
        MyBase.New()
        Init(log_id, log_no, object_id, object_type, op_type, op_spec, repository_id, path_id, content, doc_revision)
    End Sub

    ''' <summary>
    ''' Replaces every field; arguments left out return to their defaults.
    ''' </summary>
    Public Sub Init(Optional ByVal log_id As String = "", Optional ByVal log_no As Integer = 0,
                   Optional ByVal object_id As Integer = 0, Optional object_type As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow,
                      Optional op_type As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow,
                      Optional op_spec As String = "", Optional ByVal repository_id As Integer = 0, Optional ByVal path_id As String = "",
                      Optional content As String = "", Optional ByVal doc_revision As Integer = 0)
        With Me
            .logId = log_id
            .logNo = log_no
            .objectId = object_id
            .objectType = object_type
            .opType = op_type
            .opSpec = op_spec
            .repositoryId = repository_id
            .pathId = path_id
            .content = content
            .docRevision = doc_revision
        End With

    End Sub

End Class

''' <summary>
''' 对象日志查询
''' </summary>
''' <remarks></remarks>
Public Class DmLogs
    Inherits Bo

    Public Sub New(ByVal inMC As CESTypeConnState, Optional ByVal objPath As String = "")
        MyBase.New(inMC, objPath)

    End Sub

    ''' <summary>
    ''' Returns one page of log rows for the object, or Nothing when the execution check fails.
    ''' pageSize, pageIndex and rowCount go straight to CSqlHelper.QueryPage, and rowCount is ByRef,
    ''' so it can carry a value back.
    ''' </summary>
    Public Function GetAll(ByVal objectId As Integer, ByVal objectType As CESENUM_DMLOG_OBJTYPE, Optional ByVal pageSize As Integer = 0, Optional ByVal pageIndex As Integer = 1,
                           Optional ByRef orderBy As String = "", Optional ByVal sortMode As System.Windows.Forms.SortOrder = Windows.Forms.SortOrder.None,
                           Optional ByRef rowCount As Integer = 0) As IESRecordset
        Dim rs As IESRecordset
        Dim params As cESParams
        Dim strSql As String


        m_err.Reset()

        Try
            ' VER_EXISTS is the logged document revision found in ES_DMDOC_HISTORY, otherwise the
            ' one found in ES_DMDOC, otherwise 0. Both joins require b.OBJECT_TYPE to be the
            ' document type, so details of any other type always get 0.
            strSql = "select " & Join(New String() {"OBJECT_ID", "OBJECT_TYPE", "FUNC_NAME", "OP_TYPE", "LOG_DESC", "OP_SPEC", "DOC_REVISION", "OP_TIME", "USER_NAME"}, ",") & _
                        ",ISNULL(c.REVISION,ISNULL(d.REVISION,0)) as VER_EXISTS " & _
                       "from ES_DMLOG a,ES_DMLOG_DETAIL b " & _
                       "left join ES_DMDOC_HISTORY c on c.DOC_ID = b.OBJECT_ID and c.REVISION=DOC_REVISION and b.OBJECT_TYPE=" & CESENUM_DMLOG_OBJTYPE.kObjIsDoc & _
                       " left join ES_DMDOC d on d.DOC_ID  = b.OBJECT_ID and d.REVISION=DOC_REVISION and b.OBJECT_TYPE=" & CESENUM_DMLOG_OBJTYPE.kObjIsDoc & _
                      " where b.LOG_ID = a.LOG_ID"
            ' Rds uses COALESCE in place of ISNULL; both forms return the first non-null argument
            ' here.
            If Me.m_oDba.DBMSType = DBMSTypes.kDbmsRds Then
                strSql = strSql.Replace("ISNULL", "COALESCE")
            End If

            params = New cESParams()

            ' Each case binds its parameters from index 0. An object type that matches none of
            ' these cases adds no condition, so logs for all objects are returned.
            Select Case objectType
                Case CESENUM_DMLOG_OBJTYPE.kObjIsRepository
                    params.SetInt(0, "REPOSITORY_ID", objectId)
                    strSql = strSql + " and b.REPOSITORY_ID = ?"

                Case CESENUM_DMLOG_OBJTYPE.kObjIsFolder
                    params.SetInt(0, "FOLDER_ID", objectId)
                    ' Folder logs cover every detail whose PATH_ID begins with the folder's
                    ' PATH_ID. The text from ConcatStr(DBMSType) goes between c.PATH_ID and '%' to
                    ' form the LIKE pattern, so a folder path /1/5/ matches details under /1/5/
                    ' and /1/5/9/.
                    strSql = String.Format(strSql & " and exists (select 1 from ES_DMFOLDER c where c.FOLDER_ID = ? and b.PATH_ID like c.PATH_ID{0}'%')",
                                             SqlHelper.ConcatStr(m_oDba.DBMSType))

                Case CESENUM_DMLOG_OBJTYPE.kObjIsDoc
                    params.SetInt(0, "OBJECT_ID", objectId)
                    params.SetInt(1, "OBJECT_TYPE", objectType)
                    strSql = strSql + " and b.OBJECT_ID = ? and b.OBJECT_TYPE = ?"

            End Select

            Dim lOrderBy As String = ""

            ' An explicit order goes through updateSortOrder together with sortMode. When no order
            ' is given, the newest logs come first.
            If orderBy.Length > 0 Then
                lOrderBy = CSqlHelper.updateSortOrder(orderBy, sortMode)
            Else
                lOrderBy = "OP_TIME Desc"
            End If
            strSql = strSql & " order by " & lOrderBy

            rs = CSqlHelper.QueryPage(strSql, params, pageSize, pageIndex, rowCount, m_oDba)

            ' A failed execution check sets the result to Nothing, so callers should test for
            ' Nothing and then read m_err.
            If Not m_err.CheckExecIsOk(m_oDba, ToString) Then
                rs = Nothing
            End If
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20508, ex.Message)
        End Try

        Return rs

    End Function
End Class
End Namespace
