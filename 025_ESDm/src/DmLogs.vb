' Writes and reads document-management operation logs. DmLog holds one header (session, user,
' description, calling function) plus a list of DmLogDetail rows; NewLog resets the header and
' appends a detail, and Save writes the header, then the details, then commits, stopping at the
' first failure. DmLogDetail is a plain record of one logged operation. DmLogs returns one page of
' log rows for a repository, folder or document, joined with the document revision when the detail
' concerns a document. Errors go to m_err, and callers see only False or Nothing.
Imports System.Runtime.InteropServices
Imports CLDBCommon
Imports ESCore3
Imports ESCOMLib
''' <summary>
''' The items of this collection are the detail rows, and the fields below form the header they
''' share.
''' </summary>
Public Class DmLog
    Inherits Bos(Of DmLogDetail)

    Private m_sLogId As String = "" '准备插入的日志ID，派生出多条明细
    Private m_sSesId As String = ""
    '描述
    Private m_sDesc As String = ""
    Private m_iUserId As Integer = 0
    Private m_sUserName As String = ""
    Private m_sUserLogin As String = ""
    Private m_dOpTime As DateTime = #1/1/1900#  '默认为插入的当前时间
    Private m_sComputer As String = ""
    Private m_sIp As String = ""
    Private m_iAppNo As Integer = 0
    '当前调用的函数名
    Private m_sFuncName As String = ""

    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub

    ''' <summary>
    ''' Init
    ''' </summary>
    Public Sub New(Optional ByVal func_name As String = "", _
            Optional ByVal desc As String = "", _
            Optional ByVal log_id As String = "", Optional ByVal ses_id As String = "", _
            Optional ByVal user_id As Integer = 0, Optional ByVal user_name As String = "", Optional ByVal user_login As String = "", _
            Optional ByVal op_time As DateTime = #1/1/1900#, Optional ByVal computer As String = "", Optional ByVal ip As String = "", Optional ByVal app_no As Integer = 0)
        MyBase.New()
        ' Fields not passed keep Init's defaults: empty strings, zeros and 1/1/1900.
        Me.Init(func_name, desc, log_id, ses_id, user_id, user_name, user_login, op_time, computer, ip, app_no)
    End Sub
    ''' <summary>
    ''' Any argument left out resets its field to the default, so a call with only func_name and
    ''' desc also clears the log id and user fields.
    ''' </summary>
    Public Sub Init(Optional ByVal func_name As String = "", _
            Optional ByVal desc As String = "", _
            Optional ByVal log_id As String = "", Optional ByVal ses_id As String = "", _
            Optional ByVal user_id As Integer = 0, Optional ByVal user_name As String = "", Optional ByVal user_login As String = "", _
            Optional ByVal op_time As DateTime = #1/1/1900#, Optional ByVal computer As String = "", Optional ByVal ip As String = "", Optional ByVal app_no As Integer = 0)
        m_sLogId = log_id
        m_sSesId = ses_id
        m_sDesc = desc
        m_iUserId = user_id
        m_sUserName = user_name
        m_sUserLogin = user_login
        m_dOpTime = op_time
        m_sComputer = computer
        m_sIp = ip
        m_iAppNo = app_no
        '当前调用的函数名
        m_sFuncName = func_name
    End Sub

    ''' <summary>
    ''' 准备记录日志调用，多条明细，参数为一整条明细
    ''' </summary>
    Public Sub NewLog(Optional ByVal func_name As String = "", Optional ByVal desc As String = "", Optional ByVal object_id As Integer = 0, Optional ByVal object_type As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow, _
    Optional ByVal op_type As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow, Optional ByVal op_spec As String = "", Optional ByVal repository_id As Integer = 0, Optional ByVal path_id As String = "", Optional ByVal content As String = "", Optional ByVal doc_revision As Integer = 0)
        ' Resetting the header empties m_sLogId, so the next save draws a new log id. Existing
        ' details are not removed, so repeated NewLog calls build up details for one header.
        Me.Init(func_name, desc)
        ' The log number 1 given here is replaced when the details are numbered during saving.
        Me.Add(New DmLogDetail(, 1, object_id, object_type, op_type, op_spec, repository_id, path_id, content, doc_revision))
    End Sub

    Public Function SaveNewLog(Optional ByVal func_name As String = "", Optional ByVal desc As String = "", Optional ByVal object_id As Integer = 0, Optional ByVal object_type As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow, _
    Optional ByVal op_type As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow, Optional ByVal op_spec As String = "", Optional ByVal repository_id As Integer = 0, Optional ByVal path_id As String = "", Optional ByVal content As String = "", Optional ByVal doc_revision As Integer = 0) As Boolean
        Try
            m_err.Reset()
            Me.NewLog(func_name, desc, object_id, object_type, op_type, op_spec, repository_id, path_id, content, doc_revision)
            ' Exit Function leaves the default False in the result, which is also what a caught
            ' exception returns.
            If Me.Save() = False Then Exit Function
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20101, ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Header and details are written through the same accessor, and the commit runs only when both
    ''' inserts succeed.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            m_err.Reset()
            '插入主日志
            If Me.InsertDmLog(m_oDba) = False Then Exit Function
            '插入明细
            If Me.InsertDmLogDetail(m_oDba) = False Then Exit Function
            ' A failed commit is copied into m_err from the accessor's state before returning
            ' False.
            If m_oDba.CommitTrans() = False Then
                m_err.CheckExecIsOk(m_oDba)
                Exit Function
            End If
            Return True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20101, ex.Message)
        End Try
        Return False
    End Function

    Private Function InsertDmLog(ByVal dba As IDBAccessor) As Boolean
        ' Session, user id, user name and app number always come from the connection's login info,
        ' replacing whatever Init set.
        m_sSesId = m_oConnState.loginInfo.sesId
        m_iUserId = m_oConnState.loginInfo.userId
        m_sUserName = m_oConnState.loginInfo.userName
        m_iAppNo = m_oConnState.loginInfo.appNo
        ' A log id is drawn from the system id source only when none was given, so a preset id is
        ' kept.
        If String.IsNullOrEmpty(m_sLogId) Then
            m_sLogId = Me.DBPub.GetSysId_s(m_oDba, CESENUM_SYSID.SysIdLogId)
            If m_err.CheckExecIsOk(Me.DBPub.err) = False Then
                Exit Function
            End If
        End If
        Dim index As Integer
        Dim oParams As cESParams

        Dim sSql As String = ""
        sSql = "insert into ES_DMLOG"
        sSql &= " ("
        sSql &= Join(New String() {"LOG_ID", "SES_ID", "LOG_DESC", "USER_ID", "USER_NAME", "USER_LOGIN", "OP_TIME", "COMPUTER", "IP", "APP_NO", "FUNC_NAME"}, ",")
        sSql &= ") "
        sSql &= " select  "
        ' The placeholders bind by position: the five "?" before UserLogin, then APP_NO and
        ' FUNC_NAME. UserLogin, Computer and IP come from the session log row, and OP_TIME comes
        ' from the database's date-time function for this DBMS.
        sSql &= Join(New String() {"?", "?", "?", "?", "?", "UserLogin", Me.DBPub.SqlFuncDateTime(dba.DBMSType), "Computer", "IP", "?", "?"}, ",")
        sSql &= " from ESSystem..ES_SesLog"
        ' Because the values come from a select, the header row is written only when ES_SesLog has
        ' a row for this session.
        sSql &= " where sesId=?"

        index = -1
        oParams = New cESParams()
        With oParams
            index += 1 : .SetText(index, "LOG_ID", m_sLogId)
            index += 1 : .SetText(index, "SES_ID", m_sSesId)
            index += 1 : .SetText(index, "LOG_DESC", m_sDesc)
            index += 1 : .SetInt(index, "USER_ID", m_iUserId)
            index += 1 : .SetText(index, "USER_NAME", m_sUserName)
            index += 1 : .SetInt(index, "APP_NO", m_iAppNo)
            index += 1 : .SetText(index, "FUNC_NAME", m_sFuncName)
            ' SES_ID is set a second time, at position 7, to fill the sesId placeholder in the
            ' where clause; the eight parameters must stay in placeholder order.
            index += 1 : .SetText(index, "SES_ID", m_sSesId)
        End With
        If dba.ExecSql(sSql, oParams) = False Then
            m_err.CheckExecIsOk(dba)
            Exit Function
        End If
        Return True
    End Function
    Private Function InsertDmLogDetail(ByVal dba As IDBAccessor) As Boolean
        '插入明细表
        Dim index As Integer = -1
        Dim detailNo As Integer = 0
        Dim oParams As New cESParams
        detailNo = 0
        For Each oDetail As DmLogDetail In Me.List
            ' Details are numbered 1, 2, 3 in list order, which overwrites the numbers they were
            ' created with.
            detailNo += 1
            oDetail.logNo = detailNo

            ' index restarts at -1 for each detail, so its ten fields fill positions 0 to 9.
            index = -1
            With oParams
                ' Each detail is saved under the header's m_sLogId, not under its own logId field.
                index += 1 : .SetText(index, "LOG_ID", Me.m_sLogId)
                index += 1 : .SetInt(index, "LOG_NO", oDetail.logNo)
                index += 1 : .SetInt(index, "OBJECT_ID", oDetail.objectId)
                index += 1 : .SetInt(index, "OBJECT_TYPE", oDetail.objectType)
                index += 1 : .SetInt(index, "OP_TYPE", oDetail.opType)
                index += 1 : .SetText(index, "OP_SPEC", oDetail.opSpec)
                index += 1 : .SetInt(index, "REPOSITORY_ID", oDetail.repositoryId)
                index += 1 : .SetText(index, "PATH_ID", oDetail.pathId)
                index += 1 : .SetText(index, "CONTENT", oDetail.content)
                index += 1 : .SetInt(index, "DOC_REVISION", oDetail.docRevision)
            End With
        Next
        ' InsertTable runs once, after the loop, with the parameters built above.
        If dba.InsertTable("ES_DMLOG_DETAIL", oParams) = False Then
            m_err.CheckExecIsOk(dba)
            Exit Function
        End If
        Return True
    End Function
End Class
''' <summary>
''' Holds one logged operation; DmLog fills its log number and log id when saving.
''' </summary>
Public Class DmLogDetail
    Inherits Bo
    Public logId As String = ""
    Public logNo As Integer = 0
    Public objectId As Integer = 0
    Public objectType As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow
    Public opType As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow
    Public opSpec As String = ""
    Public repositoryId As Integer = 0
    Public pathId As String = ""
    Public content As String = ""
    Public docRevision As Integer = 0

    Public Sub New(Optional ByVal log_id As String = "", Optional ByVal log_no As Integer = 0, Optional ByVal object_id As Integer = 0, Optional ByVal object_type As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow, _
    Optional ByVal op_type As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow, Optional ByVal op_spec As String = "", Optional ByVal repository_id As Integer = 0, Optional ByVal path_id As String = "", Optional ByVal content As String = "", Optional ByVal doc_revision As Integer = 0)
        MyBase.New()
        Me.Init(log_id, log_no, object_id, object_type, op_type, op_spec, repository_id, path_id, content, doc_revision)
    End Sub
    Public Sub Init(Optional ByVal log_id As String = "", Optional ByVal log_no As Integer = 0, Optional ByVal object_id As Integer = 0, Optional ByVal object_type As CESENUM_DMLOG_OBJTYPE = CESENUM_DMLOG_OBJTYPE.kObjUnknow, _
    Optional ByVal op_type As CESENUM_DMLOG_OPTYPE = CESENUM_DMLOG_OPTYPE.kDmLogOpUnknow, Optional ByVal op_spec As String = "", Optional ByVal repository_id As Integer = 0, Optional ByVal path_id As String = "", Optional ByVal content As String = "", Optional ByVal doc_revision As Integer = 0)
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
''' Reads log entries for display, one page at a time.
''' </summary>
Public Class DmLogs
    Inherits Bo
    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        MyBase.New(connState, otherDb)
    End Sub
    Public Function GetAll(ByVal objectId As Integer, ByVal objectType As CESENUM_DMLOG_OBJTYPE, Optional ByVal pageSize As Integer = 0, Optional ByVal pageIndex As Integer = 1, Optional ByRef orderBy As String = "", Optional ByVal sortMode As System.Windows.Forms.SortOrder = System.Windows.Forms.SortOrder.None, Optional ByRef rowCount As Integer = 0) As IESRecordset
        m_err.Reset()
        Try
            Dim sSql As String
            sSql = "select " & _
                    Join(New String() {"OBJECT_ID", "OBJECT_TYPE", "FUNC_NAME", "OP_TYPE", _
                                       "LOG_DESC", "OP_SPEC", "DOC_REVISION", "OP_TIME", "USER_NAME"}, ",") & _
                    ",ISNULL(c.REVISION,ISNULL(d.REVISION,0)) as VER_EXISTS" & _
                    " from ES_DMLOG a,ES_DMLOG_DETAIL b" & _
                    " left join ES_DMDOC_HISTORY c on c.DOC_ID = b.OBJECT_ID and c.REVISION=DOC_REVISION and b.OBJECT_TYPE=" & CESENUM_DMLOG_OBJTYPE.kObjIsDoc & _
                    " left join ES_DMDOC d on d.DOC_ID  = b.OBJECT_ID and d.REVISION=DOC_REVISION and b.OBJECT_TYPE=" & CESENUM_DMLOG_OBJTYPE.kObjIsDoc & _
                    " where b.LOG_ID = a.LOG_ID"


            Dim oParams As New cESParams
            ' For any other object type no condition is added and oParams stays empty, so the
            ' whole log is returned.
            Select Case objectType
                Case CESENUM_DMLOG_OBJTYPE.kObjIsRepository
                    oParams.SetInt(0, "REPOSITORY_ID", objectId)
                    sSql = sSql & " and b.REPOSITORY_ID = ?"
                Case CESENUM_DMLOG_OBJTYPE.kObjIsFolder
                    oParams.SetInt(0, "FOLDER_ID", objectId)
                    ' This matches every detail whose PATH_ID begins with the given folder's
                    ' PATH_ID.
                    sSql = sSql & " and exists (select 1 from ES_DMFOLDER c where c.FOLDER_ID = ? and b.PATH_ID like c.PATH_ID+'%')"
                Case CESENUM_DMLOG_OBJTYPE.kObjIsDoc
                    oParams.SetInt(0, "OBJECT_ID", objectId)
                    oParams.SetInt(1, "OBJECT_TYPE", objectType)
                    sSql = sSql & " and b.OBJECT_ID = ? and b.OBJECT_TYPE = ?"
            End Select

            '排序
            Dim orderCol As String = ""
            ' Without a caller's order the newest operations come first.
            If orderBy.Length > 0 Then
                orderCol = showPageData.GetOrderBy(orderBy, sortMode)
            Else
                orderCol = "OP_TIME Desc"
            End If
            sSql = sSql & " order by " & orderCol

            '分页的数据
            Dim rstDmLogs As IESRecordset
            ' pageSize, pageIndex and the ByRef rowCount are passed on unchanged to the shared
            ' paging helper.
            rstDmLogs = showPageData.getPageData(sSql, oParams, pageSize, pageIndex, rowCount, m_oDba)
            ' On error Nothing is returned and the details stay in m_err.
            If m_err.CheckExecIsOk(m_oDba, ToString) = False Then
                rstDmLogs = Nothing
                Exit Function
            End If

            Return rstDmLogs
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20508, ex.Message)
        End Try
        Return Nothing
    End Function
End Class
