' Wraps the program's repository classes in one-call query helpers, so callers get departments,
' roles, users, tables, templates, rules, standards and similar lists without handling connections
' or error codes themselves. Nearly every function creates a new repository, connects it with the
' shared g_newConnState, calls one getter, and turns a failure reported by the repository into a
' thrown System.Exception carrying its ErrDescription. A few helpers connect to the local database
' through g_newConnState.db instead. Some helpers read the signed-in goUser and g_oAclRule to
' adjust their filters, and DataFilterStr2Object parses filter XML into condition objects through
' the _getNodeAttr overloads. Option Compare Text makes every string = and <> comparison in the
' module case-insensitive.
Option Compare Text

Module SimpleQry
    Public Sub debug_msgbox(s As String)
        ' Appends one line per call to debug.txt under the application's base directory;
        ' AppendAllText creates the file on the first call and adds to it after that.
        Dim sFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "\debug.txt"
        System.IO.File.AppendAllText(sFile, s & vbCrLf)

    End Sub

    ''' <summary>
    ''' Looks up a department by its number, returns its Id and fills deptName and isOuter through
    ''' the ByRef parameters. For a missing department the outputs are first reset to 0, "" and
    ''' False, and then an exception with the repository's error text is thrown, so a caller that
    ''' catches it sees cleared values rather than stale ones.
    ''' </summary>
    Public Function DeptIdByNo(deptNo As String, Optional ByRef deptName As String = "", Optional ByRef isOuter As Boolean = False) As Integer
        Dim oDeptRepo As New ESDeptRepo
        oDeptRepo.Connect(g_newConnState, "", "")
        Dim oDept As ESDept = oDeptRepo.GetOne(deptNo)
        If oDept Is Nothing Then
            DeptIdByNo = 0
            deptName = ""
            isOuter = False
            Throw New System.Exception(oDeptRepo.ErrDescription)
        End If

        DeptIdByNo = oDept.Id
        deptName = oDept.Name
        isOuter = oDept.IsOuter

    End Function
    ''' <summary>
    ''' Resolves a department id to its name; an id the repository cannot load raises an exception
    ''' instead of giving an empty name.
    ''' </summary>
    Function DeptName(deptId As Integer) As String
        Dim oDeptRepo As New ESDeptRepo
        oDeptRepo.Connect(g_newConnState, "", "")
        Dim oDept As ESDept = oDeptRepo.GetOne(deptId)
        If oDept Is Nothing Then
            DeptName = ""
            Throw New System.Exception(oDeptRepo.ErrDescription)
        End If

        DeptName = oDept.Name
    End Function
    ''' <summary>
    ''' The defaults -1 and "" are passed to the repository's GetList unchanged; only a Nothing
    ''' result counts as failure, so an empty list is returned normally.
    ''' </summary>
    Function GetDepts(Optional rootIds As String = "", Optional outer As Integer = -1) As ESDepts
        Dim oDeptRepo As New ESDeptRepo
        oDeptRepo.Connect(g_newConnState, "", "")
        Dim oDepts As ESDepts = oDeptRepo.GetList(outer, rootIds)
        If oDepts Is Nothing Then
            Throw New System.Exception(oDeptRepo.ErrDescription)
        End If
        Return oDepts

    End Function

    '获取根据部门id查询出和这些部门交集的部门,用逗号分割
    Function GetDeptsById(deptIds As String) As ESDepts
        Dim oDeptRepo As New ESDeptRepo
        oDeptRepo.Connect(g_newConnState, "", "")
        Dim oDepts As ESDepts = oDeptRepo.GetList(deptIds)
        If oDepts Is Nothing Then
            Throw New System.Exception(oDeptRepo.ErrDescription)
        End If
        Return oDepts

    End Function

    ''' <summary>
    ''' Passes the three filters straight to the repository together with a fixed True fourth
    ''' argument; a call with a single String argument matches the overload below exactly and goes
    ''' there instead.
    ''' </summary>
    Function GetRoles(Optional canAssignOnly As Boolean = False, Optional inDeptIds As String = "", Optional includeSubDept As Boolean = False) As ESRoles
        Dim oRoleRepo As New ESRoleRepo
        oRoleRepo.Connect(g_newConnState, "", "")
        Dim oRoles As ESRoles = oRoleRepo.GetList(canAssignOnly, inDeptIds, includeSubDept, True)
        If oRoles Is Nothing Then
            Throw New System.Exception(oRoleRepo.ErrDescription)
        End If
        Return oRoles

    End Function
    Function GetRoles(roleIds As String) As ESRoles
        Dim oRoleRepo As New ESRoleRepo
        oRoleRepo.Connect(g_newConnState, "", "")
        Dim oRoles As ESRoles = oRoleRepo.GetList(roleIds)
        If oRoles Is Nothing Then
            Throw New System.Exception(oRoleRepo.ErrDescription)
        End If
        Return oRoles

    End Function
    Function GetRole(roleId As Integer) As ESRole
        Dim oRoleRepo As New ESRoleRepo
        oRoleRepo.Connect(g_newConnState, "", "")
        Dim oRole As ESRole = oRoleRepo.GetOne(roleId, False)
        If oRole Is Nothing Then
            Throw New System.Exception(oRoleRepo.ErrDescription)
        End If
        Return oRole

    End Function
    ''' <summary>
    ''' Unlike GetRole, a role that cannot be loaded yields False rather than an exception, so
    ''' callers cannot tell a missing role from one that is not built in.
    ''' </summary>
    Function RoleIsBuiltIn(roleId As Integer) As Boolean
        Dim oRoleRepo As New ESRoleRepo
        oRoleRepo.Connect(g_newConnState, "", "")
        Dim oRole As ESRole = oRoleRepo.GetOne(roleId, False)
        If oRole Is Nothing Then
            RoleIsBuiltIn = False
        Else
            RoleIsBuiltIn = oRole.BuiltIn
        End If

    End Function

    Function GetRoleGroups() As ESRoleGroups
        Dim oRepo As New ESRoleGroupRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oRoleGroups As New ESRoleGroups
        oRoleGroups = oRepo.GetList()
        If oRoleGroups Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oRoleGroups

    End Function
    Function GetRoleClasses() As ESRoleClasses
        Dim oRepo As New ESRoleClassRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oRoleClasses As New ESRoleClasses
        oRoleClasses = oRepo.GetList()
        If oRoleClasses Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oRoleClasses

    End Function
    Function GetDesigners() As ESUsers
        Dim oUserRepo As New ESUserRepo
        oUserRepo.Connect(g_newConnState, "", "")
        Dim oUsers As New ESUsers
        ' goUser's Id, DeptId and OrgId scope the designer list, so goUser must be set before this
        ' is called.
        oUsers = oUserRepo.GetAllDesigner(goUser.Id, goUser.DeptId, goUser.OrgId)
        If oUsers Is Nothing Then
            Throw New System.Exception(oUserRepo.ErrDescription)
        End If
        Return oUsers

    End Function

    Function GetUsers(Optional roleName As String = "", Optional roleId As Integer = 0, Optional uType As Integer = -1, Optional deptIds As String = "", Optional withSubDept As Boolean = False, Optional inUserIds As String = "", Optional validOnly As Boolean = False, Optional mgrId As Integer = 0) As ESUsers
        Dim oUserRepo As New ESUserRepo
        oUserRepo.Connect(g_newConnState, "", "")
        Dim oUsers As New ESUsers
        ' All eight filters are forwarded by position with a trailing False, so the argument order
        ' here must stay in step with the repository's GetList parameters whenever either side
        ' changes.
        oUsers = oUserRepo.GetList(roleName, roleId, uType, deptIds, withSubDept, inUserIds, validOnly, mgrId, False)
        If oUsers Is Nothing Then
            Throw New System.Exception(oUserRepo.ErrDescription)
        End If
        Return oUsers

    End Function
    Function GetDataDomains() As ESDataDomains
        Dim oDataDomainRepo As New ESDataDomainRepo
        oDataDomainRepo.Connect(g_newConnState, "", "")
        Dim oDataDomains As New ESDataDomains
        oDataDomains = oDataDomainRepo.GetAll("")
        If oDataDomains Is Nothing Then
            Throw New System.Exception(oDataDomainRepo.ErrDescription)
        End If
        Return oDataDomains

    End Function
    Function GetSimpleFlds(dtId As Integer) As ESDBFields
        Dim oRepo As New ESDBFieldRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oFlds As New ESDBFields
        oFlds = oRepo.GetAllSimple(dtId)
        If oFlds Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oFlds

    End Function

    Function GetTablesForDesigner(ByVal userId As Integer, Optional qry As Boolean = False, Optional rewrite As Boolean = False, Optional map As Boolean = False) As ESDBTables
        ' At least one of the three flags must be True; otherwise the exception is thrown before
        ' any connection is opened.
        If qry = False And rewrite = False And map = False Then
            Throw New System.Exception("GetDTsForDesigner:qry,rewrite,map三个参数必须有一个为true")
        End If

        '上传了新版本,超级管理员的名字过滤要去掉,在FavTb,这样就解决了没有默认表的问题
        If g_oAclRule.AdminDesignAll AndAlso goUser.Name.ToLower = "administrator" Then
            ' When the administrator-wide design rule is on and the signed-in user is named
            ' administrator in any letter case, userId becomes 0. Because userId is ByVal, the
            ' caller's variable is unchanged.
            userId = 0
        End If

        Dim oRepo As New ESDBTableRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oDBTables As New ESDBTables
        ' The flags are tested in the order qry, rewrite, map, and only the first True one is
        ' used. For example, rewrite = True together with map = True calls GetAllForDesigner_Write
        ' only.
        If qry Then
            oDBTables = oRepo.GetAllForDesigner_Qry(userId, True)
        ElseIf rewrite Then
            oDBTables = oRepo.GetAllForDesigner_Write(userId, True)
        ElseIf map Then
            oDBTables = oRepo.GetAllForDesigner_Map(userId, True)
        End If

        If oDBTables Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oDBTables

    End Function
    Function CheckDtExists(dtName As String) As Boolean
        Dim oRepo As New ESDBTableRepo
        oRepo.Connect(g_newConnState, "", "")
        ' Returns the repository's answer directly with no look at its error state, so a failed
        ' check shows only through the returned Boolean.
        Return oRepo.CheckDtExist(dtName)

    End Function

    Function GetDBTables(filter As CESType_FilterTable, Optional withFlds As Boolean = True, Optional withRts As Boolean = False) As ESDBTables
        Dim oRepo As New ESDBTableRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oDBTables As New ESDBTables
        oDBTables = oRepo.GetAll(filter, withFlds, withRts)
        If oDBTables Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oDBTables

    End Function
    Function CheckCanUseOpenquery(ByVal dts As ESDBTables) As Boolean
        Dim oRepo As New ESDBTableRepo
        oRepo.Connect(g_newConnState, "", "")
        ' Like CheckDtExists, hands back the repository's verdict without inspecting
        ' ErrDescription.
        Return oRepo.CheckCanUseOpenquery(dts)
    End Function
    Function GetCaxTablesFromXml(caxXml As String) As ESDBTables
        Dim oRepo As New ESDBTableRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oDBTables As New ESDBTables
        ' Table definitions are read from the supplied XML string, with a fixed empty second
        ' argument and False; a Nothing result becomes an exception.
        oDBTables = oRepo.GetAllFromXml(caxXml, "", False)
        If oDBTables Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oDBTables

    End Function

    Function GetDropdowns(Optional classId As Integer = 0, Optional designerId As Integer = 0) As ESStdDropdowns
        Dim oRepo As New ESStdDropdownRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New ESStdDropdowns
        ' classId and designerId are packed into a dropdown filter and passed on even when 0;
        ' GetStdLists, GetStdTrees and Get2dBarcodes build the same filter type the same way.
        Dim filter As New CESType_FilterDropdown
        filter.ClassId = classId
        filter.DesignerId = designerId
        objs = oRepo.GetAll(filter, False)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function
    Function GetStdLists(Optional classId As Integer = 0, Optional designerId As Integer = 0) As ESStdLists
        Dim oRepo As New ESStdListRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New ESStdLists
        Dim filter As New CESType_FilterDropdown
        filter.ClassId = classId
        filter.DesignerId = designerId
        objs = oRepo.GetAll(filter, False, True)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function

    'select list的条件
    Function DataFilterStr2Object(filter As String) As CESType_DataFilterCond
        Dim oFilterCond As New CESType_DataFilterCond

        ' An empty string returns the fresh condition with no items and no parse attempt, so a
        ' blank filter never yields Nothing.
        If filter = "" Then
            Return oFilterCond
        End If

        Dim xmlDoc As New Xml.XmlDocument
        ' Clearing XmlResolver stops LoadXml from fetching external DTDs or entities named in the
        ' filter text.
        xmlDoc.XmlResolver = Nothing
        ' Malformed filter text throws an XmlException here, and it propagates to the caller.
        xmlDoc.LoadXml(filter)

        Dim rootNode As System.Xml.XmlElement
        rootNode = xmlDoc.DocumentElement
        ' GetAttribute returns "" when the root has no op attribute, so a missing op becomes an
        ' empty string rather than an error.
        oFilterCond.op = rootNode.GetAttribute("op")

        Dim oCondItem As CESType_DataFilterCondItem
        Dim oNode As System.Xml.XmlElement
        ' Each child of the root becomes one condition item, in document order. For example, <c
        ' op="and"><i fldname="F1" v="5"/></c> gives op "and" and one item with FName "F1" and v
        ' "5"; TName and v1 are "", op takes the eq default, DateValueType is 0 and BaseType is 2.
        For Each oNode In rootNode.ChildNodes
            oCondItem = New CESType_DataFilterCondItem

            oCondItem.op = _getNodeAttr(oNode, "op", CStr(CESEnum_BinaryCompare.eq))
            oCondItem.TName = _getNodeAttr(oNode, "ctbname", "")
            oCondItem.FName = _getNodeAttr(oNode, "fldname", "")
            oCondItem.v = _getNodeAttr(oNode, "v", "")
            oCondItem.v1 = _getNodeAttr(oNode, "v1", "")
            ' The Integer literals 0 and 2 select the Integer overload of _getNodeAttr, so a
            ' non-numeric dVtype or baseType falls back to these defaults instead of failing.
            oCondItem.DateValueType = _getNodeAttr(oNode, "dVtype", 0)
            oCondItem.BaseType = _getNodeAttr(oNode, "baseType", 2)
            oFilterCond.CondList.Add(oCondItem)

        Next


        Return oFilterCond
    End Function
    ''' <summary>
    ''' Returns the attribute's text whenever the attribute exists, even if that text is empty, and
    ''' dftValue only when it is absent: v="" yields "", while a missing v yields the default.
    ''' </summary>
    Function _getNodeAttr(node As System.Xml.XmlElement, attrName As String, dftValue As String) As String
        Dim attrValue As String
        attrValue = dftValue
        If Not node.Attributes.GetNamedItem(attrName) Is Nothing Then
            attrValue = node.GetAttribute(attrName)
        End If
        Return attrValue

    End Function
    ''' <summary>
    ''' Reads the attribute as text and parses it with Int32.TryParse, falling back to dftValue for
    ''' an absent, empty, non-numeric or out-of-range value. For example, baseType="7" gives 7,
    ''' while baseType="x" or "99999999999" gives the default.
    ''' </summary>
    Function _getNodeAttr(node As System.Xml.XmlElement, attrName As String, dftValue As Integer) As Integer
        Dim temp As String = dftValue.ToString
        Dim attrValue As Integer
        If Not node.Attributes.GetNamedItem(attrName) Is Nothing Then
            temp = node.GetAttribute(attrName)
        End If
        If Int32.TryParse(temp, attrValue) Then
            Return attrValue
        End If

        Return dftValue

    End Function

    Function GetStdTrees(Optional classId As Integer = 0, Optional designerId As Integer = 0, Optional notMultiFlds As Boolean = False, Optional withDetail As Boolean = False) As ESStdTrees
        Dim oRepo As New ESStdTreeRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New ESStdTrees
        Dim filter As New CESType_FilterDropdown
        filter.ClassId = classId
        filter.DesignerId = designerId
        filter.NotMultiFlds = notMultiFlds
        ' Uses the same filter as GetDropdowns plus NotMultiFlds; withDetail is forwarded and the
        ' trailing True is fixed.
        objs = oRepo.GetAll(filter, withDetail, True)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function

    ''' <summary>
    ''' An Integer argument selects this by-id lookup and a String argument the by-name overload
    ''' below; a tree that cannot be loaded throws in both.
    ''' </summary>
    Function GetTree(id As Integer) As ESStdTree
        Dim oRepo As New ESStdTreeRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim obj As ESStdTree = oRepo.GetOne(id)
        If obj Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return obj

    End Function

    Function GetTree(name As String) As ESStdTree
        Dim oRepo As New ESStdTreeRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim obj As ESStdTree = oRepo.GetOne(name)
        If obj Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return obj

    End Function

    Function GetFillStds(Optional stdType As CESEnum_StdType = CESEnum_StdType.unknown, Optional exlcudeThisType As Boolean = False, Optional designerId As Integer = 0, Optional stdTypes As String = "", Optional stdName As String = "") As ESFillStds
        '填充部门的StdSrcId
        Dim oFillStdRepo As New ESFillStdRepo
        oFillStdRepo.Connect(g_newConnState, "", "")
        Dim oFillStds As New ESFillStds
        Dim filter As New CESType_FilterDropdown
        With filter
            ' A stdType of 0 leaves both the type filter and the exclusion flag unset, so
            ' exlcudeThisType only has an effect together with a non-zero stdType. designerId,
            ' stdTypes and stdName are always copied, empty or not.
            If stdType <> 0 Then
                .stdType = stdType
                .StdTypeIsExcludeFilter = exlcudeThisType
            End If
            .DesignerId = designerId '这里的designer是填空部门的创建者
            .StdTypes = stdTypes
            .Name = stdName
        End With

        oFillStds = oFillStdRepo.GetAll(filter)
        If oFillStds Is Nothing Then
            Throw New System.Exception(oFillStdRepo.ErrDescription)
        End If
        Return oFillStds

    End Function

    Function Get2dBarcodes(Optional classId As Integer = 0, Optional designerId As Integer = 0) As ESStd2dBarCodes
        Dim oRepo As New ESStd2dBarCodeRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New ESStd2dBarCodes
        Dim filter As New CESType_FilterDropdown
        filter.ClassId = classId
        filter.DesignerId = designerId
        objs = oRepo.GetAll(filter)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function

    Function GetRuleQrys(ruleIds As String) As cRuleQrys
        ' Wraps the id list in a rule filter and goes through the same GetAll path as the filter
        ' overload below, which can also read from the local database.
        Dim oRepo As New cRuleQryRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New cRuleQrys
        Dim filter As New CESType_FilterRule
        filter.Ids = ruleIds
        objs = oRepo.GetAll(filter)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function
    Function GetRuleQrys(filter As CESType_FilterRule, Optional fromLocalDB As Boolean = False) As cRuleQrys
        Dim oRepo As New cRuleQryRepo
        ' fromLocalDB switches to ConnectLocal on g_newConnState.db; everything after the
        ' connection is the same for both sources.
        If fromLocalDB Then
            oRepo.ConnectLocal(g_newConnState.db, "")
        Else
            oRepo.Connect(g_newConnState, "", "")
        End If
        Dim objs As New cRuleQrys
        objs = oRepo.GetAll(filter)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function

    Function GetRulesMail(filter As CESType_FilterRule) As cRuleInsDTs
        Dim oRepo As New cRuleInsDTRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New cRuleInsDTs
        objs = oRepo.GetList(filter)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function

    Function GetRuleInsDTs(ruleIds As String) As cRuleInsDTs
        Dim oRepo As New cRuleInsDTRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As cRuleInsDTs
        objs = oRepo.GetList(ruleIds)
        ' Unlike most helpers here, this one and the similar ruleIds wrappers below detect failure
        ' through ErrNumber, not a Nothing result, so a Nothing list returned with ErrNumber 0
        ' reaches the caller unchanged.
        If oRepo.ErrNumber <> 0 Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return objs

    End Function
    Function GetRuleUpds(ruleIds As String) As cRuleUpds
        Dim oRepo As New cRuleUpdRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As cRuleUpds
        objs = oRepo.GetList(ruleIds)
        If oRepo.ErrNumber <> 0 Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return objs

    End Function
    Function GetRuleDelDetails(ruleIds As String) As cRuleDelDetails
        Dim oRepo As New cRuleDelDetailRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As cRuleDelDetails
        objs = oRepo.GetList(ruleIds)
        If oRepo.ErrNumber <> 0 Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return objs

    End Function
    Function GetRuleInsDetails(ruleIds As String) As cRuleInsDetails
        Dim oRepo As New cRuleInsDetailRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As cRuleInsDetails
        objs = oRepo.GetList(ruleIds)
        If oRepo.ErrNumber <> 0 Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return objs

    End Function
    ''' <summary>
    ''' This filter overload judges failure by a Nothing result rather than ErrNumber, unlike the
    ''' ruleIds overload above.
    ''' </summary>
    Function GetRuleInsDetails(filter As CESType_FilterRule) As cRuleInsDetails
        Dim oRepo As New cRuleInsDetailRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New cRuleInsDetails
        objs = oRepo.GetAll(filter)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return objs

    End Function
    Function GetRuleNewCases(ruleIds As String) As cRuleNewCases
        Dim oRepo As New cRuleNewCaseRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As cRuleNewCases
        objs = oRepo.GetList(ruleIds)
        If oRepo.ErrNumber <> 0 Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return objs

    End Function
    Function GetRuleDelCases(ruleIds As String) As cRuleDelCases
        Dim oRepo As New cRuleDelCaseRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As cRuleDelCases
        objs = oRepo.GetList(ruleIds)
        If oRepo.ErrNumber <> 0 Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return objs

    End Function
    Function GetRuleNewWords(ruleIds As String) As cRuleNewWords
        Dim oRepo As New cRuleNewWordRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As cRuleNewWords
        objs = oRepo.GetList(ruleIds)
        If oRepo.ErrNumber <> 0 Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return objs

    End Function
    '算法和vb6下不一样
    Function GetNewVersionOfRuleFilter(filterVB6 As CESType_FilterRule) As CESType_FilterRule
        ' Copies seven fields from the given filter into a fresh one and only reads filterVB6; any
        ' other field stays at its default in the result.
        Dim filterNew As New CESType_FilterRule
        With filterNew
            .Ids = filterVB6.Ids
            .Names = filterVB6.Names
            .Op = filterVB6.Op
            .rtIds = filterVB6.rtIds
            .RuleType = filterVB6.RuleType
            .SuperRuleType = filterVB6.SuperRuleType
            .wftId = filterVB6.wftId
        End With

        Return filterNew

    End Function
    '获取本地库中所有分支表
    Function GetRttsFromLocalDB(rtId As String) As ESRtTables
        Dim oRepo As New ESRtTableRepo
        ' Runs the same query with the same flags as GetRtts(rtId), but through ConnectLocal on
        ' g_newConnState.db instead of the shared connection state.
        oRepo.ConnectLocal(g_newConnState.db, "")
        Dim objs As New ESRtTables
        objs = oRepo.GetAll(rtId, True, False, False)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function


    Function GetRtts(rtId As String) As ESRtTables
        Dim oRepo As New ESRtTableRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New ESRtTables
        objs = oRepo.GetAll(rtId, True, False, False)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function

    Function GetRtts(filter As CESType_FilterRtTable) As ESRtTables
        Dim oRepo As New ESRtTableRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New ESRtTables
        ' This filter overload passes two flags where the rtId overloads pass three.
        objs = oRepo.GetAll(filter, True, False)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function
    Function GetWordTmps() As ESTmpWords
        Dim oRepo As New ESTmpWordRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New ESTmpWords
        objs = oRepo.GetAll()
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function
    Function GetTmps(designerId As Integer, Optional dgn As Boolean = False, Optional qry As Boolean = False, Optional rewrite As Boolean = False, Optional map As Boolean = False, Optional simple As Boolean = False, Optional withWorkflow As Boolean = False) As cTmps
        Dim oRepo As New cTmpRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New cTmps
        ' Every flag is forwarded to GetAllForDesigner without requiring any to be True, unlike
        ' GetTablesForDesigner.
        objs = oRepo.GetAllForDesigner(designerId, dgn, qry, rewrite, map, simple, withWorkflow)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function

    Function GetTmps(Optional withWorkflow As Boolean = False, Optional classId As Integer = 0) As cTmps
        Dim oRepo As New cTmpRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New cTmps
        ' When withWorkflow is True, classId is ignored and GetAll_WithWorkflow is used; otherwise
        ' GetAll gets an empty first argument and classId.
        If withWorkflow Then
            objs = oRepo.GetAll_WithWorkflow()
        Else
            objs = oRepo.GetAll("", classId)
        End If

        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function

    '查询代答的表单
    Function GetTmps(userId As Integer, agentId As Integer, Optional canFill As Boolean = True) As cTmps
        ' Argument types choose among the three overloads: GetTmps(5) reaches the designer
        ' overload, GetTmps(5, 7) reaches this one because the second Integer matches agentId
        ' exactly, and GetTmps() or GetTmps(True) reaches the workflow overload.
        Dim oRepo As New cTmpRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New cTmps
        objs = oRepo.GetAll(userId, agentId, canFill, False)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs

    End Function

    Function GetTmpClasses() As ESTmpClasss
        Dim oRepo As New ESTmpClassRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New ESTmpClasss
        objs = oRepo.GetAll(0)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs
    End Function
    Function GetTmpClassTree(childPath As String) As ESTmpClasss
        Dim oRepo As New ESTmpClassRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim objs As New ESTmpClasss
        objs = oRepo.GetTree(childPath)
        If objs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        Return objs
    End Function

    Function GetMenuOfDesigner(ByVal userId As Integer, Optional qry As Boolean = False, Optional rewrite As Boolean = False, Optional map As Boolean = False) As cMenus
        '上传了新版本,超级管理员的名字过滤要去掉,在FavTb,这样就解决了没有默认表的问题
        If g_oAclRule.AdminDesignAll AndAlso goUser.Name.ToLower = "administrator" Then
            ' Applies the same administrator override as GetTablesForDesigner, but passes all
            ' three flags through and does not require any of them to be True.
            userId = 0
        End If
        Dim oRepo As New cMenuRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oDBTables As New cMenus
        oDBTables = oRepo.GetAllOfDesigner(userId, qry, rewrite, map)
        If oDBTables Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oDBTables
    End Function
    '获取管理范围内的流程
    Function GetAllBOsForDesigner(opType As Integer, userId As Integer, classId As Integer, ParamArray objType() As CESEnum_objType) As cBOs
        Dim oRepo As cBORepo
        Dim i As Integer
        Dim sType As String = ""
        ' Joins the numeric values of objType with commas: two types whose values are 1 and 3 give
        ' "1,3", and no types give "", which is still passed on as ObjTypes.
        For i = 0 To objType.Length - 1
            If i > 0 Then
                sType = sType + ","
            End If
            sType = sType + CInt(objType(i)).ToString
        Next
        oRepo = New cBORepo
        oRepo.Connect(g_newConnState, "", "")
        Dim obj As CESType_FilterObj
        ' Filter fields not assigned here keep their default values.
        obj.OpType = opType
        obj.ObjTypes = sType
        obj.UserId = userId
        obj.rtClassId = classId
        Dim oBOs As New cBOs
        oBOs = oRepo.GetAllForDesigner(obj)
        If oBOs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oBOs

    End Function

    Function GetAllBOsForDesigner(filter As CESType_FilterObj) As cBOs
        Dim oRepo As New cBORepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oBOs As New cBOs
        oBOs = oRepo.GetAllForDesigner(filter)
        If oBOs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oBOs

    End Function
    '获取不区分管理范围的流程
    Function GetAllBOs(opType As Integer, userId As Integer, classId As Integer, ParamArray objType() As CESEnum_objType) As cBOs
        ' Builds its filter exactly like the ParamArray GetAllBOsForDesigner but calls GetAll
        ' instead of GetAllForDesigner.
        Dim oRepo As cBORepo
        Dim i As Integer
        Dim sType As String = ""
        For i = 0 To objType.Length - 1
            If i > 0 Then
                sType = sType + ","
            End If
            sType = sType + CInt(objType(i)).ToString
        Next
        oRepo = New cBORepo
        oRepo.Connect(g_newConnState, "", "")
        Dim obj As CESType_FilterObj
        obj.OpType = opType
        obj.ObjTypes = sType
        obj.UserId = userId
        obj.rtClassId = classId
        Dim oBOs As New cBOs
        oBOs = oRepo.GetAll(obj)
        If oBOs Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oBOs

    End Function

    '表单的编辑权利域
    Sub AssignTmpAuth2(ByRef rootDeptId As Integer, ByRef sameRoleWithCurrentUser As Boolean)
        Dim oRepo As New ESGlobalSafeRepo
        oRepo.Connect(g_newConnState, "", "")
        ' The ACL rule is fetched before the outputs are touched, so if it cannot be loaded the
        ' exception leaves the caller's rootDeptId and sameRoleWithCurrentUser as they were.
        Dim oAclRules As CESType_AclRule = oRepo.GetAclRule()
        If oAclRules Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If

        ' From here the outputs start at -1 and False, and an RWScope of 0 returns with exactly
        ' these values.
        rootDeptId = -1
        sameRoleWithCurrentUser = False
        If oAclRules.RWScope = 0 Then
            Exit Sub
        End If
        ' RWDeptSet 1 takes the signed-in user's DeptId and 2 takes the OrgId; any other value
        ' keeps rootDeptId at -1. RWRoleSet only matters when it equals 1.
        If oAclRules.RWDeptSet = 1 Then
            rootDeptId = goUser.DeptId
        ElseIf oAclRules.RWDeptSet = 2 Then
            rootDeptId = goUser.OrgId
        End If

        If oAclRules.RWRoleSet = 1 Then
            sameRoleWithCurrentUser = True
        End If
    End Sub

    Function UseNewVersionOfSaveForm(rtId As String, wftId As Integer) As Boolean
        Dim defered As String = ""
        UseNewVersionOfSaveForm = False

        ' g_oEMnew fills defered through its third argument; any non-empty text is shown with
        ' EchoMsg before the decision is returned.
        UseNewVersionOfSaveForm = g_oEMnew.UseNewVersionOfSaveForm(rtId, wftId, defered)
        If defered <> "" Then
            EchoMsg(defered)
        End If

    End Function

    Sub DumpSqlite(flag As String)
    End Sub

    '测试使用,生成和正式版一样的文件
    Sub Debug_PromptNewVersion()
        EchoMsg("自动设计--已生成下列表单的新版本:")

    End Sub

    Function GetBanners(ByVal builtIn As Integer, Optional ByVal userId As Integer = 0) As cESBanners
        Dim oBanners As New cESBanners
        Dim oBannerRepo As New cESBannerRepo
        oBannerRepo.Connect(g_newConnState, "", "")
        oBanners = oBannerRepo.GetAll(builtIn, userId)
        ' Failure is judged by ErrNumber, so when ErrNumber is 0 whatever GetAll returned, even
        ' Nothing, is passed back.
        If oBannerRepo.ErrNumber <> 0 Then
            Throw New System.Exception(oBannerRepo.ErrDescription)
        End If

        Return oBanners
    End Function
    Public Function GetAllCAxWriter(docType As CESEnum_CaxDocType) As cRuleCadWriters
        Dim oRepo As New cRuleCadWriterRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oCaxWriter As New cRuleCadWriters
        ' docType is forwarded as the only filter; a Nothing result raises the repository's error
        ' text.
        oCaxWriter = oRepo.GetAll(docType)
        If oCaxWriter Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oCaxWriter
    End Function
    Public Function GetAllDataSource() As cESDataSources
        Dim oRepo As New ESDataSourceRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oDataSources As New cESDataSources
        oDataSources = oRepo.GetAll
        If oDataSources Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oDataSources
    End Function

    Public Function GetAllStdClass(Optional stdType As CESEnum_StdType = 0) As ESStdClass
        Dim oRepo As New ESStdClassRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oClasss As New ESStdClass
        ' The default stdType of 0 reaches the repository unchanged.
        oClasss = oRepo.GetAll(stdType)
        If oClasss Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oClasss
    End Function
    Public Function GetAllViewClass() As ESViewClass
        Dim oRepo As New ESViewClassRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oClasss As New ESViewClass
        oClasss = oRepo.GetAll
        If oClasss Is Nothing Then
            Throw New System.Exception(oRepo.ErrDescription)
        End If
        Return oClasss
    End Function

    Public Function GetWaterMarking(rtId As String, sheetId As Integer) As ESWaterMarking
        Dim oRepo As New ESSheetPropRepo
        oRepo.Connect(g_newConnState, "", "")
        Dim oWater As ESWaterMarking = oRepo.GetWaterMarking(rtId, sheetId)
        ' Unlike the rest of the module, failure here is a non-empty ErrDescription. It is raised
        ' with Err.Raise and number -1, which reaches .NET callers as an exception, and otherwise
        ' the result is returned as is.
        If oRepo.ErrDescription <> "" Then
            Err.Raise(-1, , oRepo.ErrDescription)
        End If
        Return oWater
    End Function
End Module
