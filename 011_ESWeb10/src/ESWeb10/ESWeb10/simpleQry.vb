' Thin loaders over ESCore3 repositories. Each one creates a repository, connects it with the
' caller's connection state, then asks for a list or recordset. When the result is Nothing, it
' raises an Exception carrying the repository's ErrDescription. Nothing is kept between calls.
' GetQrySubTabData chains two calls, loading the query definition before fetching its data, and
' GetRuleQrys can connect to a local database instead.
Imports CLDBCommon
Imports ESCore3

Namespace ESWeb10.ESWeb10
Partial Public Module SimpleQry
    ''' <summary>
    ''' deptIds goes to GetList unchanged. An empty collection is returned as is, and only Nothing
    ''' raises.
    ''' </summary>
    Public Function GetDeptsById(ByVal conn As CESTypeConnState, ByVal deptIds As String) As ESDepts
        Dim dpObj As New ESDeptRepo
        Dim dps As ESDepts

        dpObj.Connect(conn, "", "")
        dps = dpObj.GetList(deptIds)
        If dps Is Nothing Then
            Throw New Exception(dpObj.ErrDescription)
        End If
        Return dps
    End Function
    ''' <summary>
    ''' Every optional filter is forwarded to GetList in declaration order, followed by a fixed
    ''' False. The defaults (empty strings, 0, -1, False) are passed through as they are.
    ''' </summary>
    Public Function GetUsers(ByVal conn As CESTypeConnState, Optional ByVal roleName As String = "", Optional ByVal roleId As Integer = 0, Optional ByVal uType As Integer = -1, Optional ByVal deptIds As String = "", Optional ByVal withSubDept As Boolean = False, Optional ByVal inUserIds As String = "", Optional ByVal validOnly As Boolean = False, Optional ByVal mgrId As Integer = 0) As ESUsers
        Dim obj As New ESUserRepo
        Dim lst As ESUsers
        obj.Connect(conn, "", "")
        lst = New ESUsers
        lst = obj.GetList(roleName, roleId, uType, deptIds, withSubDept, inUserIds, validOnly, mgrId, False)
        If lst Is Nothing Then
            Throw New Exception(obj.ErrDescription)
        End If
        GetUsers = lst
    End Function
    Public Function GetRoles(ByVal conn As CESTypeConnState, ByVal roleIds As String) As ESRoles
        Dim obj As New ESRoleRepo
        Dim lst As ESRoles
        obj.Connect(conn, "", "")
        lst = obj.GetList(roleIds)
        If lst Is Nothing Then
            Throw New Exception(obj.ErrDescription)
        End If
        Return lst
    End Function
    ''' <summary>
    ''' When fromLocalDB is True, the repository connects through ConnectLocal with localDbKey, and
    ''' conn is ignored. Otherwise conn is used, and localDbKey goes as the third argument to
    ''' Connect.
    ''' </summary>
    Public Function GetRuleQrys(ByVal filter As CESType_FilterRule, Optional ByVal fromLocalDB As Boolean = False, Optional ByVal conn As CESTypeConnState = Nothing, Optional ByVal localDbKey As String = "") As cRuleQrys
        Dim obj As New cRuleQryRepo
        Dim dt As cRuleQrys
        If fromLocalDB = True Then
            obj.ConnectLocal(localDbKey, "")
        Else
            obj.Connect(conn, "", localDbKey)
        End If
        dt = New cRuleQrys
        dt = obj.GetAll(filter)
        If dt Is Nothing Then
            Throw New Exception(obj.ErrDescription)
        End If
        Return dt
    End Function
    Public Function GetRuleInsDetails(ByVal filter As CESType_FilterRule, ByVal conn As CESTypeConnState) As cRuleInsDetails
        Dim obj As New cRuleInsDetailRepo
        Dim dt As cRuleInsDetails
        obj.Connect(conn, "", "")
        dt = New cRuleInsDetails
        dt = obj.GetAll(filter)
        If dt Is Nothing Then
            Throw New Exception(obj.ErrDescription)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Like the other loaders, both the query lookup and the data fetch are checked for
    ''' Nothing. Otherwise the recordset goes back exactly as GetData gives it.
    ''' </summary>
    Public Function GetQrySubTabData(conn As connInfo, qryId As Integer, dtId As Integer, dataFilter As String) As CLDBCommon.IESRecordset
        Dim qryObj As ESQryRepo
        Dim q As cESQry
        Dim recOut As CLDBCommon.IESRecordset
        Dim recTotal As Integer
        Dim cmdqExported As String = ""

        qryObj = New ESQryRepo
        qryObj.Connect(conn.m_stateForEsCore3, "", "")
        ' GetOne loads the query definition by qryId, and its arguments after qryId are fixed.
        q = qryObj.GetOne(qryId, True, 0, False)
        If q Is Nothing Then
            Throw New Exception(qryObj.ErrDescription)
        End If
        ' Only dataFilter and dtId come from the caller, and every other argument to GetData is
        ' fixed here.
        recOut = qryObj.GetData(q, recTotal, cmdqExported, 0, 1, dataFilter, "", False, "", CESEnum_OrdType.None, "", 0, dtId, "")
        If recOut Is Nothing Then
            Throw New Exception(qryObj.ErrDescription)
        End If
        '没有数据不算错误.
        Return recOut
    End Function

    ''' <summary>
    ''' Unlike the other rule loaders, this one calls GetList rather than GetAll on its repository.
    ''' </summary>
    Public Function GetRulesMail(ByVal filter As CESType_FilterRule, ByVal conn As CESTypeConnState) As cRuleInsDTs
        Dim obj As New cRuleInsDTRepo
        Dim dt As cRuleInsDTs
        obj.Connect(conn, "", "")
        dt = New cRuleInsDTs
        dt = obj.GetList(filter)
        If dt Is Nothing Then
            Throw New Exception(obj.ErrDescription)
        End If
        Return dt
    End Function
End Module
End Namespace
