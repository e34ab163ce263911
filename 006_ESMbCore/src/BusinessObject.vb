' Base for data-access business objects. It opens a database accessor in one of two ways: from a
' server connection state through Connect, or from a local key and file through ConnectLocal.
' Subclasses and the helpers below then run queries through m_oDba. The public methods report
' failure by returning False and recording a code and message in m_err, which callers read through
' Err, ErrNumber, ErrDescription and Source. A connect call must come first, because NewDBAForRPC,
' CheckAKIsUnique and the lookup functions all read m_oDba or the stored connection settings.
Imports ESCore

Public MustInherit Class BusinessObject
    ''' <summary>
    ''' Shared error holder written by the methods here and by subclasses; methods that call Reset
    ''' clear an earlier failure first, while the others leave it in place until they overwrite it.
    ''' </summary>
    Protected m_err As New CesError

    ''' <summary>
    ''' Kept after Connect so NewDBAForRPC can open a second accessor with the same server, database
    ''' and session settings.
    ''' </summary>
    Protected m_oConnState As ESCore.CESTypeConnState
    ''' <summary>
    ''' Current accessor; Connected is True exactly when this is not Nothing.
    ''' </summary>
    Protected m_oDba As CLDBCommon.IDBAccessor
    Protected DBPub As New ESMbCore.DBPub
    Protected m_bExistsDb As Boolean = False

    ''' <summary>
    ''' Remembered by ConnectLocal so that NewDBAForRPC can reopen the same local database when the
    ''' accessor is of the client type.
    ''' </summary>
    Protected m_sLocalDBKey As String
    Protected m_sLocalDBFile As String
    Private oDBACreator As New CLDBCommon.cDBAccessorCreator
#Region "连接及属性"
    ''' <summary>
    ''' Leaves the object unconnected; call Connect or ConnectLocal before any query method.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' 创建服务器类
    ''' </summary>
    Public Sub New(ByVal connState As ESCore.CESTypeConnState, Optional ByVal otherDb As String = "")
        ' The Boolean result of Connect is discarded here, so after this constructor check
        ' Connected or ErrNumber to learn whether the connection opened.
        Connect(connState, otherDb)
    End Sub

    ''' <summary>
    ''' 异常信息描述
    ''' </summary>
    Public ReadOnly Property Err() As ICesError
        Get
            Err = m_err
        End Get
    End Property
    ''' <summary>
    ''' 获取错误代码
    ''' </summary>
    Public ReadOnly Property ErrNumber() As Integer
        Get
            ErrNumber = m_err.ErrNumber
        End Get
    End Property
    ''' <summary>
    ''' 获取错误描述
    ''' </summary>
    Public ReadOnly Property ErrDescription() As String
        Get
            ErrDescription = m_err.ErrDescription
        End Get
    End Property
    ''' <summary>
    ''' 异常信息来源
    ''' </summary>
    Public ReadOnly Property Source() As String
        Get
            Source = m_err.Source
        End Get
    End Property
    ''' <summary>
    ''' 是否已经连接
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Connected = Not (m_oDba Is Nothing)
        End Get
    End Property
    ''' <summary>
    ''' 连接数据库
    ''' </summary>
    Public Overridable Function Connect(ByVal connState As ESCore.CESTypeConnState, Optional ByVal otherDb As String = "") As Boolean
        Try
            ' The state is stored before it is validated, so even a rejected call replaces any
            ' earlier connection settings.
            Me.m_oConnState = connState
            ' A non-empty otherDb points the connection at another database while keeping server,
            ' port, token and session; an empty or Nothing value keeps connState.db.
            If Not String.IsNullOrEmpty(otherDb) Then
                m_oConnState.db = otherDb
            End If
            ' An unassigned state fails with code 10000 before any accessor is created, so m_oDba
            ' keeps whatever it held before.
            If Me.m_oConnState.assigned = enumYesNo.enumNo Then
                m_err.SetError(10000, ResourceExternal.LoadResString("R1052"), ToString())
                Return False
            End If
            ' The seventh argument is True for any isLocal value other than enumNo, and the eighth
            ' is True only for the tstoneOEM and SmartClient application types.
            Me.m_oDba = oDBACreator.CreateAccessor( _
             Me.m_oConnState.server, _
             Me.m_oConnState.port, _
             Me.m_oConnState.proxy, _
             Me.m_oConnState.db, _
             Me.m_oConnState.token, _
             Me.m_oConnState.dbmsType, _
             Me.m_oConnState.isLocal <> enumYesNo.enumNo, _
             Me.m_oConnState.loginInfo.appNo = enumAppType.tstoneOEM OrElse Me.m_oConnState.loginInfo.appNo = enumAppType.SmartClient, _
             Me.m_oConnState.loginInfo.sesId, _
             Nothing)

            ' A Nothing result has already cleared m_oDba, so Connected turns False and the
            ' recorded error is 10006.
            If Me.m_oDba Is Nothing Then
                m_err.SetError(10006, ResourceExternal.LoadResString("R1053"), ToString())
                Return False
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(10005, ex.Message, "")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 连接到本地数据库
    ''' </summary>
    Public Overridable Function ConnectLocal(Optional ByVal key As String = "", Optional ByVal fileName As String = "") As Boolean
        Try
            ' Both values are stored even when empty, because NewDBAForRPC reuses them.
            Me.m_sLocalDBKey = key
            Me.m_sLocalDBFile = fileName
            Me.m_oDba = oDBACreator.CreateAccessor_Local(m_sLocalDBKey, m_sLocalDBFile)
            ' Failure to open gives code 10008; other non-COM exceptions give 10007.
            If Me.m_oDba Is Nothing Then
                m_err.SetError(10008, ResourceExternal.LoadResString("R1054"), ToString())
                Return False
            End If
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(10007, ex.Message, "")
        End Try
        Return False
    End Function
#End Region

#Region "通用函数"
    ''' <summary>
    ''' 为客户端调用组件中的xxxRPC函数使用。
    ''' xxxRPC函数允许参数Aobjects从客户端传递到服务器
    ''' </summary>
    Protected Function NewDBAForRPC() As CLDBCommon.IDBAccessor
        ' Requires a prior Connect or ConnectLocal, since m_oDba is read here; a client-type
        ' accessor is reopened from the stored local key and file, any other from the stored
        ' connection state.
        If Me.m_oDba.DBMSType = CLDBCommon.DBMSTypes.dbmsClient Then
            NewDBAForRPC = New CLDBCommon.cDBAccessorCreator().CreateAccessor_Local(m_sLocalDBKey, m_sLocalDBFile)
            Return NewDBAForRPC
        End If
        ' Each call returns a new accessor separate from m_oDba, built with the same arguments
        ' Connect used; a Nothing result is returned as is without setting m_err.
        NewDBAForRPC = New CLDBCommon.cDBAccessorCreator().CreateAccessor( _
                   Me.m_oConnState.server, _
                   Me.m_oConnState.port, _
                   Me.m_oConnState.proxy, _
                   Me.m_oConnState.db, _
                   Me.m_oConnState.token, _
                   Me.m_oConnState.dbmsType, _
                   Me.m_oConnState.isLocal <> enumYesNo.enumNo, _
                   Me.m_oConnState.loginInfo.appNo = enumAppType.tstoneOEM OrElse Me.m_oConnState.loginInfo.appNo = enumAppType.SmartClient, _
                   Me.m_oConnState.loginInfo.sesId, _
                   Nothing)
    End Function
#End Region

#Region "公共方法"
    ''' <summary>
    ''' 检查要添加的对象的关键字是否唯一
    ''' </summary>
    ''' <param name="v">字段v的值</param>
    ''' <param name="table">表名/视图名称</param>
    ''' <param name="fld">字段名称</param>
    ''' <param name="keyFld">关键字名称，一个字符串</param>
    ''' <param name="keyV">关键字的值，一个Integer类型的值</param>
    Protected Function CheckAKIsUnique(ByVal v As String, ByVal table As String, ByVal fld As String, _
    Optional ByVal keyFld As String = "", Optional ByVal keyV As Integer = 0) As Boolean
        Try
            ' Parameter 0 matches fld against v; when keyFld is given, parameter 1 adds keyFld <>
            ' keyV so the record being edited is not counted as its own duplicate. For example, v
            ' = "A01", keyFld = "Id" and keyV = 7 look for rows with fld = "A01" and Id other than
            ' 7.
            Dim Params As New CLDBCommon.cESParams
            Params.SetText(0, fld, v)

            Dim Rs As CLDBCommon.IESRecordset = Nothing
            If Not String.IsNullOrEmpty(keyFld) Then
                Params.SetInt(1, keyFld, keyV, False, "<>")
            End If
            ' Only the constant column 1 is selected, since just the row count matters.
            Rs = m_oDba.SelectTable(table, "1", Params)
            If Not m_err.CheckExecIsOk(m_oDba) Then
                Return False
            End If
            ' Zero rows means the value is unique; any row produces error 10003, whose message is
            ' formatted with v.
            If Rs.rowCount = 0 Then
                Return True
            End If
            m_err.SetError(10003, m_err.GetErrMsg(ResourceExternal.LoadResString("R1006"), v), ToString())
            Return False
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
            Return False
        Catch ex As Exception
            m_err.SetError(10004, ex.Message, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Column and view names used by the attachment-field and data-field lookups below.
    ''' </summary>
    Public Const FLD_MB_RTFID As String = "RtfId"
    Public Const FLD_MB_RTTID As String = "RttId"
    Public Const FLD_MB_FLDNAME As String = "FldName"
    Public Const FLD_ES_STDNAME As String = "StdName"
    Public Const FLD_ES_DTNAME As String = "DtName"
    Public Const ES_V_RTFS As String = "ES_v_RTFS"

    ''' <summary>获取附件字段全称</summary>
    ''' <param name="RtfId">附件字段ID</param>
    ''' <param name="sFullName">返回的附件字段全称，例如“委托.年度”</param>
    ''' <param name="StdName">返回的附件字段的标准名称，例如“YEAR”</param>
    ''' <returns>成功-True 失败-False</returns>
    Public Function GeRtfsFullName(ByVal RtfId As Integer, ByRef sFullName As String, Optional ByRef StdName As String = Nothing) As Boolean
        Try
            m_err.Reset()

            Dim oRs As CLDBCommon.IESRecordset
            Dim Params As New CLDBCommon.cESParams
            ' The same Params object, holding RtfId at position 0, also supplies the single ? of
            ' the fallback query.
            Params.SetInt(0, FLD_MB_RTFID, RtfId)
            oRs = m_oDba.SelectTable(ES_V_RTFS, "DtName,FldName,StdName", Params)

            If Not m_err.CheckExecIsOk(m_oDba, ToString()) Then
                Return False
            End If

            ' When the view has no row for this id, the base tables are joined directly; that path
            ' yields an empty StdName.
            If oRs.eof Then
                Dim sSql As String = _
                   "select dt.DtName as DtName, f.Name as FldName, '' as StdName " & _
                   "from  ES_RTTS t " & _
                   "inner join ES_DataTable dt on t.DtId = dt.DtId " & _
                   "inner join  ES_AttchFld f on t.RttId = f.RttId " & _
                   "where f.Id=?"
                oRs = m_oDba.ExecQuery(sSql, Params)
            End If
            ' No row from either query still counts as success and leaves sFullName and StdName
            ' unchanged, so callers must test the outputs; otherwise sFullName is DtName and
            ' FldName joined by a dot, e.g. Sample and Year give "Sample.Year".
            If oRs.eof Then Return True

            sFullName = CStr(oRs.fieldsText(FLD_ES_DTNAME)) & "." & CStr(oRs.fieldsText(FLD_MB_FLDNAME))
            StdName = CStr(oRs.fieldsText(FLD_ES_STDNAME))

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
            Return False
        Catch ex As Exception
            ' Non-COM exceptions are recorded as 20908, the same code the other lookups use.
            m_err.SetError(20908, ex.Message)
            Return False
        End Try
    End Function

    Public Const FLD_MB_FLDID As String = "FldId"
    Public Const FLD_MB_DTID = "DtId"
    Public Const ES_V_DATAFIELD As String = "ES_v_DataField"
    ''' <summary>
    ''' 通过数据表名称和字段名称获得字段ID
    ''' </summary>
    ''' <param name="sFullName">{0}.{1}格式的名称，{0}-数据表名称，{1}-字段名称</param>
    ''' <param name="iFldId">返回字段ID</param>
    ''' <param name="iDtId">返回字段所在数据表的ID</param>
    ''' <returns>成功-True 失败-False</returns>
    Public Function getFldIdByFullName(ByVal sFullName As String, ByRef iFldId As Integer, ByRef iDtId As Integer) As Boolean
        Try
            m_err.Reset()
            ' In Visual Basic a string compared equal to Nothing is also True for "", so empty
            ' input returns True with the outputs untouched.
            If (sFullName = Nothing) Or sFullName = "" Then Return True

            Dim oRs As CLDBCommon.IESRecordset
            Dim Params As New CLDBCommon.cESParams
            ' The name is split on dots and only the first two parts are used, e.g.
            ' "Sample.Year.X" looks up table Sample and field Year; a name without a dot makes
            ' aryStr(1) throw, which is caught and reported as 20908.
            Dim aryStr() As String = sFullName.Split(".")
            Params.SetText(0, FLD_ES_DTNAME, aryStr(0))
            Params.SetText(1, FLD_MB_FLDNAME, aryStr(1))
            oRs = m_oDba.SelectTable(ES_V_DATAFIELD, "DtId,FldId", Params)
            If Not m_err.CheckExecIsOk(m_oDba, ToString()) Then Return False
            ' A missing table or field returns True without assigning iFldId or iDtId.
            If oRs.eof Then Return True
            iFldId = oRs.fieldsInt(FLD_MB_FLDID)
            iDtId = oRs.fieldsInt(FLD_MB_DTID)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
            Return False
        Catch ex As Exception
            m_err.SetError(20908, ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 通过附件字段全名，获取附件字段ID
    ''' </summary>
    ''' <param name="sFullName">附件字段全名</param>
    ''' <param name="iRtfId">返回附件字段ID</param>
    ''' <param name="iRttId">返回附件字段的RttId</param>
    Public Function getRtfIdByFullName(ByVal sFullName As String, ByRef iRtfId As Integer, _
                                       ByRef iRttId As Integer) As Boolean
        Try
            m_err.Reset()
            If (sFullName = Nothing) Or sFullName = "" Then Return True

            Dim oRs As CLDBCommon.IESRecordset
            Dim Params As New CLDBCommon.cESParams
            ' Split the same way as in getFldIdByFullName; parts 0 and 1 bind, in order, to the
            ' two ? placeholders of the fallback query.
            Dim aryStr() As String = sFullName.Split(".")
            Params.SetText(0, FLD_ES_DTNAME, aryStr(0))
            Params.SetText(1, FLD_MB_FLDNAME, aryStr(1))
            oRs = m_oDba.SelectTable(ES_V_RTFS, "RttId,RtfId", Params)
            If Not m_err.CheckExecIsOk(m_oDba, ToString()) Then Return False
            ' The view lookup is tried first; the join over ES_RTTS, ES_DataTable and ES_AttchFld
            ' runs only when the view finds nothing.
            If oRs.eof Then
                Dim sSql As String = _
                   "select f.Id as RtfId, f.RttId as RttId " & _
                   "from  ES_RTTS t " & _
                   "inner join ES_DataTable dt on t.DtId = dt.DtId " & _
                   "inner join  ES_AttchFld f on t.RttId = f.RttId " & _
                   "where dt.DtName=? and f.Name=?"
                oRs = m_oDba.ExecQuery(sSql, Params)
            End If
            ' Not found in either place returns True and leaves iRtfId and iRttId as they were.
            If oRs.eof Then Return True
            iRtfId = oRs.fieldsInt(FLD_MB_RTFID)
            iRttId = oRs.fieldsInt(FLD_MB_RTTID)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
            Return False
        Catch ex As Exception
            m_err.SetError(20908, ex.Message)
            Return False
        End Try
    End Function
#End Region

End Class
