' Abstract base for business objects. It holds a database accessor, created either from a server
' connection state or from a local database key and file, and an error object that each operation
' fills instead of throwing. Connect or ConnectLocal must succeed before derived code uses m_oDba,
' and Connected only reports whether an accessor exists. The saved connection state and local
' key/file let NewDBAForRPC open a second, independent accessor with the same settings.
' CheckAKIsUnique queries through that accessor to test whether a value already appears in a
' column.
Imports CLDBCommon

Public MustInherit Class Bo

    ''' <summary>
    ''' Shared error holder: methods return False and leave the code and message here, and Err,
    ''' ErrNumber, ErrDescription and Source expose it to callers.
    ''' </summary>
    Protected m_err As New CesError
    ''' <summary>
    ''' Kept after Connect so NewDBAForRPC can reopen the same server, and derived collections can
    ''' build items with the same state.
    ''' </summary>
    Protected m_oConnState As CESTypeConnState


    Public ReadOnly Property Err() As ICesError
        Get
            Return m_err
        End Get
    End Property

    Public ReadOnly Property ErrNumber() As Integer
        Get
            Return m_err.ErrNumber
        End Get
    End Property

    Public ReadOnly Property ErrDescription() As String
        Get
            Return m_err.ErrDescription
        End Get
    End Property

    Public ReadOnly Property Source() As String
        Get
            Return m_err.Source
        End Get
    End Property


    '对数据库操作类
    Protected m_oDba As IDBAccessor

    Protected DBPub As New DBPub()
    Protected m_bExistsDb As Boolean = False
    ''' <summary>
    ''' Remembered by ConnectLocal so NewDBAForRPC can reopen the same local database.
    ''' </summary>
    Protected m_sLocalDBKey As String
    Protected m_sLocalDBFile As String

    Private m_oDBAccessorCreator As New CLDBCommon.cDBAccessorCreator


    Public ReadOnly Property Connected() As Boolean
        Get
            ' True as soon as an accessor object was created; the connection itself is not tested
            ' here.
            Return (Not m_oDba Is Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Leaves m_oDba as Nothing, so the caller must call Connect or ConnectLocal before any
    ''' database work.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "")
        '---2--- 连接到数据库
        Call Me.Connect(connState, otherDb)
    End Sub


    Public Overridable Function Connect(ByVal connState As CESTypeConnState, Optional ByVal otherDb As String = "") As Boolean
        Try
            m_oConnState = connState
            ' A non-empty otherDb replaces the stored database name, so later NewDBAForRPC calls
            ' also open that database.
            If Not String.IsNullOrEmpty(otherDb) Then
                m_oConnState.db = otherDb
            End If

            ' An assigned value of 0 marks a state that was never filled in; no accessor is
            ' created and m_oDba keeps whatever it held before.
            If m_oConnState.assigned = 0 Then
                '参数没有赋值
                m_err.SetError(kCesErrBoConnNotExists, ResourceExternal.LoadResString("R1052"), Me.ToString)
                Return (False)
            End If

            ' isLocal becomes a Boolean by comparing with zero, and the sixth argument is True
            ' only when loginInfo.appNo is 2 or 3.
            m_oDba = m_oDBAccessorCreator.CreateAccessor(m_oConnState.server, m_oConnState.port, m_oConnState.db, m_oConnState.token, (m_oConnState.isLocal <> 0), m_oConnState.loginInfo.appNo = 2 OrElse m_oConnState.loginInfo.appNo = 3, m_oConnState.loginInfo.sesId)
            If m_oDba Is Nothing Then
                '连接到数据库失败
                m_err.SetError(kCesErrBoCreateDbaError, ResourceExternal.LoadResString("R1053"), Me.ToString)
                Return (False)
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrBoFnConnect, ex.Message)
        End Try
        Return False
    End Function

    Public Overridable Function ConnectLocal(Optional ByVal key As String = "", Optional ByVal fileName As String = "") As Boolean
        Try
            m_sLocalDBKey = key
            m_sLocalDBFile = fileName
            ' Key and file name go straight to the creator, so the defaults pass empty strings.
            m_oDba = m_oDBAccessorCreator.CreateAccessor_Local(m_sLocalDBKey, m_sLocalDBFile)
            If m_oDba Is Nothing Then
                '连接到本地库失败
                m_err.SetError(kCesErrBoCreateLocalDbaError, ResourceExternal.LoadResString("R1054"), Me.ToString)
                Return (False)
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrBoFnConnectLocal, ex.Message)
        End Try
        Return False
    End Function

    '----------要并发的时候，创建新的连接----------
    Protected Function NewDBAForRPC() As IDBAccessor
        ' Builds a fresh accessor with a new creator for concurrent work, so the caller does not
        ' share m_oDba. A DBMSType of -1 reopens the local database with the saved key and file;
        ' otherwise the saved server state is used with the same arguments as Connect. m_oDba is
        ' read here, so a prior successful connect is needed, and errors are not caught.
        If m_oDba.DBMSType = -1 Then
            Return (New CLDBCommon.cDBAccessorCreator).CreateAccessor_Local(m_sLocalDBKey, m_sLocalDBFile)
        Else
            Return (New CLDBCommon.cDBAccessorCreator).CreateAccessor( _
                m_oConnState.server, m_oConnState.port, m_oConnState.db, _
                m_oConnState.token, (m_oConnState.isLocal <> 0), _
                (m_oConnState.loginInfo.appNo = 2 OrElse _
                m_oConnState.loginInfo.appNo = 3), _
                    m_oConnState.loginInfo.sesId)
        End If
    End Function

    '-----------忽略大小写检查码值是否重复----------
    Protected Function CheckAKIsUnique(ByVal v As String, ByVal table As String, ByVal fld As String, Optional ByVal keyFld As String = "", Optional ByVal keyV As Integer = 0) As Boolean
        Dim rs As IESRecordset
        Dim params As cESParams

        Try
            params = New cESParams
            params.SetText(0, fld, v)

            rs = Nothing
            If Not String.IsNullOrEmpty(keyFld) Then
                params.SetInt(1, keyFld, keyV, False, "<>")
            End If
            ' Only the constant 1 is selected, because only the number of matching rows matters.
            rs = m_oDba.SelectTable(table, "1", params)

            ' A failed query returns False with the error already filled by CheckExecIsOk.
            If Not m_err.CheckExecIsOk(m_oDba, "") Then
                Return (False)
            End If
            If rs.rowCount = 0 Then
                Return (True)
            Else
                '编码重复，请更换编码
                m_err.SetError(kCesErrBoAKExists, m_err.GetErrMsg(ResourceExternal.LoadResString("R1006"), v), Me.ToString)
                Return (False)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(kCesErrBoFnCheckAKIsUnique, ex.Message)
        End Try
        Return False
    End Function


End Class
