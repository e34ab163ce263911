' Gathers shared database helpers that reset and then fill one error holder instead of throwing.
' They allocate numeric and formatted unique IDs through stored procedures, read the server clock,
' load a user's and department's details into a session variable, and map system field enums to
' fixed column names. Callers pass their own accessor on every call. Every caller of Instance gets
' the same object, so its error state reflects only the most recent call. After a False, empty or
' zero result, read errNumber or errDescription to learn why.
Imports System.Math
Imports System.String
Imports CLDBCommon

Public Class DBPub
    ''' <summary>
    ''' Reset at the start of each public operation and set on any failure; the err, errNumber,
    ''' errDescription and source properties all read from it.
    ''' </summary>
    Protected m_err As New CesError

    ReadOnly Property errNumber() As Int32
        Get
            Return m_err.ErrNumber
        End Get
    End Property

    ReadOnly Property errDescription() As String
        Get
            Return m_err.ErrDescription
        End Get
    End Property

    ReadOnly Property source() As String
        Get
            Return m_err.Source
        End Get
    End Property

    ReadOnly Property err() As ICesError
        Get
            Return m_err
        End Get
    End Property

    Public Shared Function Instance() As DBPub
        ' A Static local inside a Shared function is created on the first call and returned
        ' unchanged afterwards, so all callers share one object and its error state.
        Static _instance As DBPub = New DBPub()
        Return _instance
    End Function

    ' Fn: GetSysId
    ' retrn: 返回系统ID号
    ' Param: 
    '           idName      标识名称(需与sysBaseId中的编码一致)
    '           n           分配数量  
    ' Desp:
    '           分配唯一主键
    ' Jobs:
    Public Function GetSysId(ByVal dba As CLDBCommon.IDBAccessor, ByVal idName As CESENUM_SYSID, Optional ByVal n As Integer = 1) _
        As Integer

        Dim id As New Integer
        id = 0
        Try
            m_err.Reset()
            Dim sql As String
            Dim params As New CLDBCommon.cESParams()

            Dim rs As IESRecordset
            ' The two placeholders take the ID kind and the count to reserve, in that order; the
            ' first column of the first row is returned as the ID.
            sql = "GetNewId ?,?"
            params.SetInt(0, "idName", idName)
            params.SetInt(1, "n", n)
            rs = dba.ExecQuery(sql, params)

            If dba.errNumber <> 0 Then
                m_err.SetError(dba, ToString())
                ' Returns 0 on a database error or an empty result, with the reason in the error
                ' holder; the Catch paths also fall through and return 0.
                Return id
            End If

            If rs.eof Then
                m_err.SetError(ESCESystemErrors.ES_COMISVBSECONDSIDISNOTEXIST, m_err.GetErrMsg(ResourceExternal.LoadResString("R1057"), idName))
                Return id
            End If
            Return rs.fields(0, 0)
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(ESCESystemErrors.ES_COMRETURNERR, ex.Message)
        End Try

    End Function

    ' Fn: GetSysId
    ' retrn: 返回唯一ID号
    '    ID号包括四个部分，
    '               1. 前缀(比如rpt) 
    '               2. 时间段(即日期,如:20070102)
    '               3. 顺序号, 在一定时间段内需要唯一的一个整数(只包括正整数)
    '               4. 后缀(比如研报的文档格式pdf,doc等) 
    ' Param: 
    '           idName      标识名称(需与sysBaseId中的编码一致)
    ' Desp:
    '           分配唯一ID
    ' Jobs:
    Public Function GetSysId_s(ByVal dba As CLDBCommon.IDBAccessor, ByVal idName As CESENUM_SYSID) As String
        Dim id As String
        id = ""
        Try
            m_err.Reset()
            Dim sql As String
            Dim params As New CLDBCommon.cESParams()

            Dim rs As IESRecordset
            ' The count is fixed at one here; the returned row carries the sequence number, a
            ' date, the sequence width and a prefix in columns 0 to 3.
            sql = "GetNewId_s ?,1"
            params.SetInt(0, "idName", idName)
            rs = dba.ExecQuery(sql, params)

            If dba.errNumber <> 0 Then
                m_err.SetError(dba, ToString())
                Return id
            End If

            If rs.eof Then
                m_err.SetError(ESCESystemErrors.ES_COMISVBSECONDSIDISNOTEXIST, m_err.GetErrMsg(ResourceExternal.LoadResString("R1057"), idName))
                Return id
            End If

            Dim numId As Integer
            Dim d As Date
            numId = rs.fieldsInt(0)         ' 顺序号
            d = rs.fieldsDate(1)            ' 日期
            Dim nLen As Integer         ' 顺序号长度
            Dim sFlag As String         ' 前缀
            nLen = rs.fieldsInt(2)
            sFlag = rs.fieldsText(3)

            ' A stored width of 0 falls back to six digits: prefix rpt, sequence 42 and width 0
            ' give rpt, then the eight-digit date, then 000042.
            If nLen = 0 Then nLen = 6
            id = sFlag & Format(d, "yyyyMMdd") & Format(numId, StrDup(nLen, "0"))
            Return id
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(ESCESystemErrors.ES_COMRETURNERR, ex.Message)
        End Try

    End Function

    Public Function GetSysTime(ByVal dba As CLDBCommon.IDBAccessor, ByRef serverDate As Date) As Boolean
        Try
            m_err.Reset()

            Dim params As New cESParams
            Dim rs As IESRecordset
            ' The date function is chosen by database type, so the same query text works on SQLite
            ' and on the default dialect.
            rs = dba.ExecQuery("select " & SqlFuncDateTime(dba.DBMSType()), params)
            If m_err.CheckExecIsOk(dba, ToString) = False Then
                Return False
            End If
            serverDate = rs.fieldsDate(0, DateAndTime.Now)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(ESCESystemErrors.ES_COMRETURNERR, ex.Message)
        End Try

    End Function

    Public Function GetSysVar(ByVal sesId As String, ByVal dba As CLDBCommon.IDBAccessor, ByRef sysVar As cesSysVar, Optional ByVal userId As Integer = 0) As Boolean
        Try
            m_err.Reset()

            Dim params As New CLDBCommon.cESParams
            Dim rs As IESRecordset
            Dim iUserId As Integer
            iUserId = 0

            ' With no explicit user, the session ID is resolved to a user through the session log
            ' table in the separately named database, and an unknown session fails.
            If userId = 0 Then

                params.SetText(0, "sesId", sesId)
                rs = dba.SelectTable("ES_sesLog", "userId", params, , "ESSystem")
                If m_err.CheckExecIsOk(dba) = False Then
                    Return False
                End If

                If rs.eof Then
                    m_err.SetError(ESCESystemErrors.ES_SYSVARSESIDERROR, ResourceExternal.LoadResString("R1058"), ToString)
                    Return False
                End If
                iUserId = rs.fieldsInt(0, 0)
            Else
                iUserId = userId
            End If

            ' When sysVar already holds this user, nothing is reloaded, so repeated calls for the
            ' same user cost only the session lookup.
            If sysVar.userId = iUserId Then
                Return True
            End If

            params.Clear()
            params.SetInt(0, "UserId", iUserId)
            rs = dba.SelectTable("ES_v_User", "userName,userLogin,deptNo,deptName,deptFullName,dispName", params)
            If m_err.CheckExecIsOk(dba) = False Then
                Return False
            End If
            If rs.eof Then
                m_err.SetError(ESCESystemErrors.ES_SYSVARUSERNOTEXIST, m_err.GetErrMsg(ResourceExternal.LoadResString("R1059"), iUserId), ToString)
                Return False
            End If

            sysVar.userId = iUserId
            sysVar.userLogin = rs.fieldsText("userLogin")
            sysVar.userName = rs.fieldsText("userName")
            sysVar.DeptNo = rs.fieldsText("deptNo")
            sysVar.deptName = rs.fieldsText("deptName")
            ' The department and organisation display names are cleared rather than read, because
            ' the queries do not select them.
            sysVar.DeptDispName = ""
            sysVar.DeptFullName = rs.fieldsText("deptFullName")
            sysVar.userDispName = rs.fieldsText("dispName", "")

            rs = Nothing
            params.Clear()
            params.SetText(0, "deptNo", sysVar.DeptNo)
            rs = dba.SelectTable("ES_v_DeptOrg_1", "orgNo,orgName,orgFullName", params)
            If m_err.CheckExecIsOk(dba) = False Then
                Return False
            End If

            ' A department without an organisation row is not an error: the organisation fields
            ' keep their previous values and True is still returned.
            If rs.rowCount > 0 Then
                sysVar.OrgNo = rs.fieldsText("orgNo")
                sysVar.OrgName = rs.fieldsText("orgName")
                sysVar.OrgDispName = ""
                sysVar.OrgFullName = rs.fieldsText("orgFullName")
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(ESCESystemErrors.ES_COMRETURNERR, ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns getdate() for every type except SQLite, which gets datetime('now').
    ''' </summary>
    Public Function SqlFuncDateTime(ByVal type As CLDBCommon.DBMSTypes) As String
        Dim sql As String = "getdate()"
        Select Case type
            Case CLDBCommon.DBMSTypes.DBMS_SQLLITE
                sql = "datetime('now')"
        End Select
        Return sql
    End Function

    ' 
    '   AAA.sysXXXX
    '   系统中的字段名称管理
    ' 
    ' 把标准SQL中的在Excel Server中字段名 在AAA处替换为真正DB里的字段名
    ' 目前DB中的表, 所有字段默认外加Excel Server里的字段
    ' 万一数据库升级了，要做特殊处理
    '
    Public Shared Function GetSysFldName(ByVal fldName As CESEnum_SysFld) As String
        ' An unknown enum value yields an empty string, which the caller receives in place of an
        ' error.
        Dim sName As String = ""

        Select Case fldName
            Case CESEnum_SysFld.sysRcId
                sName = "ExcelServerRCID"
            Case CESEnum_SysFld.sysWiId
                sName = "ExcelServerWIID"
            Case CESEnum_SysFld.sysRn
                sName = "ExcelServerRN"
            Case CESEnum_SysFld.sysCn
                sName = "ExcelServerCN"
            Case CESEnum_SysFld.sysRc1
                sName = "ExcelServerRC1"
            Case CESEnum_SysFld.sysChanged
                sName = "ExcelServerCHG"
            Case CESEnum_SysFld.sysRtId
                sName = "ExcelServerRTID"
            Case Else
                sName = ""
        End Select
        Return sName
    End Function

End Class
