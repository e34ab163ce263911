' Wraps database access for issuing new system ids through a GetNewId stored procedure, building
' dated serial strings, reading the server clock, and loading a user's session variables into a
' CesSysVar. The data-access methods each reset m_err first and record failures there instead of
' throwing. Callers check the returned zero, empty string or False and then read errNumber,
' errDescription, source or err. SQL text is adapted to the DBMSType of the IDBAccessor passed in.
' Instance hands out one shared object, so everyone using it shares the same error state.
Option Strict Off
Option Explicit On 


Imports System.Runtime.InteropServices
Imports CLDBCommon
Imports ESCore

Namespace Global.ESDm
Public Class DBPub
    ''' <summary>
    ''' Holds only the outcome of the most recent call, because each data-access method resets it on
    ''' entry. Read it right after the call you care about.
    ''' </summary>
    Protected m_err As New CesError

    Public ReadOnly Property errNumber() As Integer
        Get
            errNumber = m_err.ErrNumber
        End Get
    End Property

    Public ReadOnly Property errDescription() As String
        Get
            errDescription = m_err.ErrDescription
        End Get
    End Property

    Public ReadOnly Property source() As String
        Get
            source = m_err.Source
        End Get
    End Property
    Public ReadOnly Property err() As ICesError
        Get
            Return m_err
        End Get
    End Property

    ''' <summary>
    ''' The Static local is built on the first call and then returned to every caller, so all users
    ''' of Instance share one m_err.
    ''' </summary>
    Public Shared Function Instance() As DBPub
        Static mr As DBPub = New DBPub()
        Return mr
    End Function

    ''' <summary>
    ''' Returns the first value in column 0 of the procedure's result, or 0 on any failure, with
    ''' details in m_err. n is passed through unchanged as the procedure's second argument.
    ''' </summary>
    Function GetSysId(ByVal dba As IDBAccessor, ByVal idName As CESENUM_SYSID, Optional ByVal n As Integer = 1) As Integer
        Dim sql As String
        Dim rs As IESRecordset
        Dim ps As cESParams
        Dim idValue As Integer
        GetSysId = 0

        Try
            m_err.Reset()

            ' This default text is used for every DBMSType not matched below. Oracle and MySQL get
            ' parenthesised call forms, and PostgreSQL gets the ODBC call escape.
            sql = "GetNewId ?,?"
            If dba.DBMSType = DBMSTypes.DBMS_ORACLE Then
                sql = "GetNewId (?,?)"
            ElseIf dba.DBMSType = DBMSTypes.DBMS_PG Then
                sql = "{call GetNewId (?,?)}"
            ElseIf dba.DBMSType = DBMSTypes.DBMS_MYSQL Then
                sql = "call GetNewId (?,?)"
            End If
            ps = New cESParams
            ps.SetInt(0, "idName", idName, False)
            ps.SetInt(1, "n", n, False)
            rs = dba.ExecQuery(sql, ps)
            ' The accessor's error is copied into m_err, with this object's ToString as context,
            ' so callers need not inspect dba themselves.
            If dba.errNumber <> 0 Then
                m_err.SetError(dba, ToString)
                Exit Function
            End If

            ' No row means the procedure knows no counter for idName. The message is built from
            ' resource R1057 and the id name.
            If rs.eof Then
                m_err.SetError(kCesErrDBPubSysIdNotDefine, m_err.GetErrMsg(ResourceExternal.LoadResString("R1057"), idName))
                Exit Function
            End If
            idValue = rs.Fields(0)
            GetSysId = idValue
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDBPubFnGetSysId, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds prefix + server date as yyyyMMdd + zero-padded counter, from columns 0 to 3 of the
    ''' procedure result. Returns an empty string on failure.
    ''' </summary>
    Function GetSysId_s(ByVal dba As IDBAccessor, ByVal idName As CESENUM_SYSID) As String
        Dim sql As String
        Dim rs As IESRecordset
        Dim ps As cESParams
        Dim idValue As Integer

        Dim dtValue As Date
        Dim nSeriesLen As Integer
        Dim s As String
        GetSysId_s = ""
        Try
            m_err.Reset()

            ' The count is fixed at 1 here, unlike GetSysId, where the caller chooses it.
            sql = "GetNewId_s ?,1"
            If dba.DBMSType = DBMSTypes.DBMS_ORACLE Then
                sql = "GetNewId_s (?,1)"
            ElseIf dba.DBMSType = DBMSTypes.DBMS_PG Then
                sql = "{call GetNewId_s (?,1)}"
            ElseIf dba.DBMSType = DBMSTypes.DBMS_MYSQL Then
                sql = "call GetNewId_s (?,1)"
            End If
            ps = New cESParams
            ps.SetInt(0, "idName", idName, False)
            rs = dba.ExecQuery(sql, ps)
            If dba.errNumber <> 0 Then
                m_err.SetError(dba, ToString)
                Exit Function
            End If

            If rs.eof Then
                m_err.SetError(kCesErrDBPubSysIdNotDefine, m_err.GetErrMsg(ResourceExternal.LoadResString("R1057"), idName))
                Exit Function
            End If
            idValue = rs.fieldsInt(0)
            dtValue = rs.fieldsDate(1)
            nSeriesLen = rs.fieldsInt(2)
            s = rs.fieldsText(3)
            ' A series length of 0 from the database falls back to six digits.
            If nSeriesLen = 0 Then
                nSeriesLen = 6
            End If
            ' StrDup builds a mask of nSeriesLen zeros, for example "000000" for 6, so idValue 42
            ' becomes "000042". A counter with more digits than the mask is written in full, not
            ' cut.
            GetSysId_s = s + Format(dtValue, "yyyyMMdd") + Format(idValue, StrDup(nSeriesLen, "0"))
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(10102, ex.Message)
        End Try
    End Function

    Function GetSysTime(ByVal dba As IDBAccessor, ByRef serverDate As Date) As Boolean
        Dim rs As IESRecordset
        Dim ps As cESParams

        Try
            m_err.Reset()
            ps = New cESParams
            ' Produces, for example, "select sysdate from dual" on Oracle, and "select getdate()"
            ' for types without their own case.
            rs = dba.ExecQuery("select " + SqlFuncDateTime(dba.DBMSType) + If(dba.DBMSType = DBMSTypes.DBMS_ORACLE, " from dual", ""), ps)
            If Not m_err.CheckExecIsOk(dba, ToString) Then
                Exit Function
            End If
            serverDate = rs.fieldsDate(0, Now)
            GetSysTime = True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(10107, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' With userId 0, the user is looked up from sesId in ES_sesLog. Otherwise the given id is used
    ''' directly. sysVar must already be an object, because its userId is read before anything is
    ''' loaded.
    ''' </summary>
    Function GetSysVar(ByVal sesId As String, ByVal dba As IDBAccessor, ByRef sysVar As CesSysVar, Optional ByVal userId As Integer = 0) As Boolean
        Dim rs As IESRecordset
        Dim ps As cESParams

        Dim nUserId As Integer


        Try
            m_err.Reset()
            ps = New cESParams
            If userId = 0 Then
                ps.SetText(0, "sesId", sesId, False, False)
                rs = dba.SelectTable("ES_sesLog", "userId", ps, , "ESSystem")
                If Not m_err.CheckExecIsOk(dba, "") Then
                    Exit Function
                End If
                If rs.eof Then
                    m_err.SetError(kCesErrDBPubSesNotExists, ResourceExternal.LoadResString("R1058"), ToString)
                    Exit Function
                End If
                nUserId = rs.fieldsInt(0)
            Else
                nUserId = userId
            End If

            ' When sysVar already belongs to this user, no query runs and all cached fields,
            ' organization included, are kept as they are.
            If sysVar.userId = nUserId Then
                GetSysVar = True
                Exit Function
            End If
            ' Clearing the parameter set lets the same cESParams carry the next query's key at
            ' index 0.
            ps.Clear()
            ps.SetInt(0, "UserId", nUserId, False)
            rs = dba.SelectTable("ES_v_User", "userName,userLogin,deptNo,deptName,deptFullName,dispName", ps)
            If Not m_err.CheckExecIsOk(dba, "") Then
                Exit Function
            End If
            If rs.eof Then
                m_err.SetError(kCesErrDBPubUserNotExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1059"), nUserId), ToString)
                Exit Function
            End If
            sysVar.userId = nUserId
            sysVar.userLogin = rs.fieldsText("userLogin")
            sysVar.userName = rs.fieldsText("userName")
            sysVar.DeptNo = rs.fieldsText("deptNo")
            sysVar.deptName = rs.fieldsText("deptName")
            sysVar.DeptDispName = ""
            sysVar.DeptFullName = rs.fieldsText("deptFullName")
            sysVar.userDispName = rs.fieldsText("dispName", "")
            rs = Nothing

            ps.Clear()
            ' The department number just loaded drives the organization lookup, so this step must
            ' follow the user query.
            ps.SetText(0, "deptNo", sysVar.DeptNo, False, False)
            rs = dba.SelectTable("ES_v_DeptOrg_1", "orgNo,orgName,orgFullName", ps)
            If Not m_err.CheckExecIsOk(dba, "") Then
                Exit Function
            End If
            ' With no organization row, the Org fields are cleared so they match the new user.
            If rs.rowCount > 0 Then
                sysVar.OrgNo = rs.fieldsText("orgNo")
                sysVar.OrgName = rs.fieldsText("orgName")
                sysVar.OrgDispName = ""
                sysVar.OrgFullName = rs.fieldsText("orgFullName")
            Else
                sysVar.OrgNo = ""
                sysVar.OrgName = ""
                sysVar.OrgDispName = ""
                sysVar.OrgFullName = ""
            End If

            GetSysVar = True
        Catch ex As COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrDBPubFnGetSysVar, ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the current-date-time SQL expression for a DBMS. Types without a case of their own,
    ''' and any unknown value, get "getdate()".
    ''' </summary>
    Function SqlFuncDateTime(ByVal type As DBMSTypes) As String
        SqlFuncDateTime = "getdate()"
        Select Case type
            Case DBMSTypes.DBMS_SQLITE
                SqlFuncDateTime = "datetime('now')"
            Case DBMSTypes.DBMS_ORACLE
                SqlFuncDateTime = "sysdate"
            Case DBMSTypes.DBMS_PG
                SqlFuncDateTime = "now()"
            Case DBMSTypes.DBMS_MYSQL
                SqlFuncDateTime = "now()"
        End Select
    End Function

    ''' <summary>
    ''' Shared, so it needs no instance. Maps each system-field enum value to its fixed column name.
    ''' Any other value yields an empty string.
    ''' </summary>
    Shared Function GetSysFldName(ByVal fldName As CESEnum_SysFld) As String
        GetSysFldName = ""
        If fldName = CESEnum_SysFld.sysRcId Then
            GetSysFldName = "ExcelServerRCID"
        ElseIf fldName = CESEnum_SysFld.sysWiId Then
            GetSysFldName = "ExcelServerWIID"
        ElseIf fldName = CESEnum_SysFld.sysRn Then
            GetSysFldName = "ExcelServerRN"
        ElseIf fldName = CESEnum_SysFld.sysCn Then
            GetSysFldName = "ExcelServerCN"
        ElseIf fldName = CESEnum_SysFld.sysRc1 Then
            GetSysFldName = "ExcelServerRC1"
        ElseIf fldName = CESEnum_SysFld.sysChanged Then
            GetSysFldName = "ExcelServerCHG"
        ElseIf fldName = CESEnum_SysFld.sysRtId Then
            GetSysFldName = "ExcelServerRTID"
        Else
            GetSysFldName = ""
        End If
    End Function

End Class
End Namespace
