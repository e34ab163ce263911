' Module-level functions wrap repository lookups for departments, users, roles, rule queries, rule
' instance details, rule mail records and query sub-table data. Each function creates its own
' repository, connects it, calls a list or fetch method and returns that result. Every function
' except GetQrySubTabData throws an Exception carrying the repository's ErrDescription when the
' result is Nothing, so callers get data or an exception, never Nothing. All functions sit in
' DUPLICATE_COPY conditional blocks, so they compile only when that symbol is defined.
Imports CLDBCommon
Imports ESCal10
Imports ESCal10.ESWeb10
Imports ESCalCln10

Namespace ESWeb10.ESWeb10
Partial Public Module SimpleQry


    '查询部门
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetDeptsById(conn As CESTypeConnState, deptIds As String) As ESDepts
        Dim esRepo As New ESDeptRepo()
        With esRepo
            .Connect(conn)

            ' A Nothing result marks a failed lookup, and ErrDescription is read inside the With
            ' block while the repository is still in scope.
            GetDeptsById = .GetList(deptIds)
            If GetDeptsById Is Nothing Then
                Throw New Exception(.ErrDescription)
            End If
        End With

    End Function
#End If


    '查询用户
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetUsers(conn As CESTypeConnState, Optional ByVal roleName As String = "", Optional ByVal roleId As Integer = 0, Optional uType As Integer = -1, Optional deptIds As String = "", Optional ByVal withSubDept As Boolean = False, Optional inUserIds As String = "", Optional validOnly As Boolean = False, Optional mgrId As Integer = 0) As ESUsers
        Dim esRepo As New ESUserRepo
        With esRepo
            .Connect(conn)

            ' The next assignment overwrites this empty collection, so a Nothing from GetList
            ' still reaches the check below and throws.
            GetUsers = New ESUsers '定义空，便于下面直接选属性
            GetUsers = .GetList(roleName, roleId, uType, deptIds, withSubDept, inUserIds, validOnly, mgrId)
            If GetUsers Is Nothing Then
                Throw New Exception(.ErrDescription)
            End If
        End With
    End Function
#End If

    '查询角色
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetRoles(conn As CESTypeConnState, roleIds As String) As ESRoles
        Dim esRepo As New ESRoleRepo
        With esRepo
            .Connect(conn)

            GetRoles = .GetList(roleIds)
            If GetRoles Is Nothing Then
                Throw New Exception(.ErrDescription)
            End If
        End With
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetRuleQrys(filter As CESType_FilterRule, Optional fromLocalDB As Boolean = False, Optional conn As CESTypeConnState = Nothing, Optional localDbKey As String = "") As cRuleQrys

        Dim esRepo As New cRuleQryRepo
        ' With fromLocalDB True, only localDbKey is used and conn is ignored; otherwise Connect
        ' gets conn and the same key, with its second argument left at its default.
        If fromLocalDB Then
            esRepo.ConnectLocal(localDbKey)
        Else
            esRepo.Connect(conn, , localDbKey)
        End If
        GetRuleQrys = New cRuleQrys
        GetRuleQrys = esRepo.GetAll(filter)
        If GetRuleQrys Is Nothing Then
            Throw New Exception(esRepo.ErrDescription)
        End If


    End Function
#End If


#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetRuleInsDetails(filter As CESType_FilterRule, conn As CESTypeConnState) As cRuleInsDetails

        Dim esRepo As New cRuleInsDetailRepo
        esRepo.Connect(conn)
        GetRuleInsDetails = New cRuleInsDetails
        GetRuleInsDetails = esRepo.GetAll(filter)
        If GetRuleInsDetails Is Nothing Then
            Throw New Exception(esRepo.ErrDescription)
        End If


    End Function
#End If

    '获取子表数据
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Takes a connInfo and connects with its m_stateForEsCore3 field, unlike the other functions,
    ''' which take the connection state directly.
    ''' </summary>
    Public Function GetQrySubTabData(conn As connInfo, qryId As Integer, dtId As Integer, dataFilter As String) As CLDBCommon.IESRecordset
        Dim txt As String = ""
        Dim iRecordCount As Integer

        Dim qryRepo As New ESQryRepo

        With qryRepo
            .Connect(conn.m_stateForEsCore3)
            Dim qry As cESQry
            qry = .GetOne(qryId, True)
            ' This result has no Nothing check, so whatever GetData returns reaches the caller,
            ' with dtId passed as a late positional argument.
            GetQrySubTabData = .GetData(qry, iRecordCount, txt, 0, 1, dataFilter, , , , , , , dtId)


        End With
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetRulesMail(filter As CESType_FilterRule, conn As CESTypeConnState) As cRuleInsDTs
        Dim esRepo As New cRuleInsDTRepo
        esRepo.Connect(conn)
        GetRulesMail = New cRuleInsDTs
        ' The rule mail records come from GetList, not from the GetAll used by the other rule
        ' functions.
        GetRulesMail = esRepo.GetList(filter)
        If GetRulesMail Is Nothing Then
            Throw New Exception(esRepo.ErrDescription)
        End If
    End Function
#End If

End Module
End Namespace
