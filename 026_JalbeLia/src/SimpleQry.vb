' Wraps the program's repository classes in one-call lookups for departments, roles, users,
' tables, standards, rules, templates, business objects, menus and settings. Most functions create
' a fresh repository, connect it with the shared g_newConnState, run one query, and turn a Nothing
' result or a nonzero ErrNumber into an exception carrying the repository's ErrDescription.
' Callers therefore get data or an exception rather than a status code. Several functions also
' read the shared goUser and g_oAclRule, so those must be loaded before the functions are called.
' One group parses an XML filter string into a condition object through two attribute helpers.
Imports JalbeLia.ESDataSourceRepo
Imports ESCore3
Imports CLDBCommon

''' <summary>
''' The module declares no fields of its own. Each call builds and connects its own repository, so
''' functions can be called in any order once the shared connection state exists.
''' </summary>
Module SimpleQry

    ''' <summary>
    ''' Writes to a log file instead of showing a box. The text plus a newline is appended to
    ''' uilog.txt in the application's base directory. AppendAllText creates the file if it is
    ''' missing and opens and closes it on every call.
    ''' </summary>
    Public Sub debug_msgbox(ByVal s As String)
        ' BaseDirectory normally ends with a path separator, which is why the file name is
        ' concatenated directly without adding one.
        Dim sTempFNameP = System.AppDomain.CurrentDomain.BaseDirectory
        Dim sTempFName As String = sTempFNameP & "uilog.txt"
        System.IO.File.AppendAllText(sTempFName, s & vbNewLine)
    End Sub

#Region "dept"
    ''' <summary>
    ''' Resolves a department number to its Id and passes the department's name and outer flag back
    ''' through the ByRef parameters. These come from the single ESDept returned by GetOne.
    ''' </summary>
    Public Function DeptIdByNo(ByVal deptNo As String, Optional ByRef deptName As String = "", _
                               Optional ByRef isOuter As Boolean = False) As Integer
        Dim oRepo As New ESDeptRepo, oDept As ESDept, deptId As Integer
        oRepo.Connect(g_newConnState)

        oDept = oRepo.GetOne(deptNo)
        ' Because the out parameters are ByRef, the caller's variables are reset to 0, empty and
        ' False before the exception propagates. A caller that catches the exception sees those
        ' reset values, not its originals.
        If oDept Is Nothing Then
            deptId = 0
            deptName = ""
            isOuter = False
            Throw (New Exception(oRepo.ErrDescription))
            Exit Function
        End If

        deptId = oDept.Id
        deptName = oDept.Name
        isOuter = oDept.IsOuter
        Return deptId
    End Function

    ''' <summary>
    ''' Looks up a department by Id rather than by number and returns only its name. A missing
    ''' department raises an exception with the repository's message instead of returning an empty
    ''' name.
    ''' </summary>
    Public Function DeptName(deptId As Integer) As String
        Dim oRepo As New ESDeptRepo, oDept As ESDept
        oRepo.Connect(g_newConnState)
        oDept = oRepo.GetOne(deptId)
        If oDept Is Nothing Then
            Throw (New Exception(oRepo.ErrDescription))
            Return ""
        End If
        Return oDept.Name
    End Function

    ''' <summary>
    ''' Returns departments filtered by rootIds and the outer flag. Both values go straight to
    ''' GetList, so the meaning of the -1 default and the format of rootIds are decided by the
    ''' repository.
    ''' </summary>
    Public Function GetDepts(Optional ByVal rootIds As String = "", Optional ByVal outer As Integer = -1) As ESDepts
        Dim oRepo As New ESDeptRepo, oDepts As ESDepts
        oRepo.Connect(g_newConnState)

        oDepts = oRepo.GetList(outer, rootIds)
        If oDepts Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oDepts
        End If
    End Function

    ''' <summary>
    ''' Uses the single-string GetList overload, so only the id list filters the result and no outer
    ''' flag is applied.
    ''' </summary>
    Public Function GetDeptsById(ByVal deptIds As String) As ESDepts
        Dim oRepo As New ESDeptRepo, oDepts As ESDepts
        oRepo.Connect(g_newConnState)

        oDepts = oRepo.GetList(deptIds)
        If oDepts Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oDepts
        End If
    End Function
#End Region

#Region "role"
    ''' <summary>
    ''' Lists roles under the three caller filters. The fourth GetList argument is fixed at True and
    ''' cannot be changed from here.
    ''' </summary>
    Public Function GetRoles(Optional ByVal canAssignOnly As Boolean = False, Optional ByVal inDeptIds As String = "",
                             Optional ByVal includeSubDept As Boolean = False) As ESRoles
        Dim oRepo As New ESRoleRepo, oRoles As ESRoles
        oRepo.Connect(g_newConnState)

        oRoles = oRepo.GetList(canAssignOnly, inDeptIds, includeSubDept, True)
        If oRoles Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oRoles
        End If
    End Function

    ''' <summary>
    ''' A single String argument selects this overload, which filters purely by role ids, rather
    ''' than the one whose first optional parameter is a Boolean.
    ''' </summary>
    Public Function GetRoles(ByVal roleIds As String) As ESRoles
        Dim oRepo As New ESRoleRepo, oRoles As ESRoles
        oRepo.Connect(g_newConnState)

        oRoles = oRepo.GetList(roleIds)
        If oRoles Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oRoles
        End If
    End Function

    ''' <summary>
    ''' Fetches one role by Id and raises the repository's error text if it is not found.
    ''' </summary>
    Public Function GetRole(roleId As Integer) As ESRole
        Dim oRepo As New ESRoleRepo
        oRepo.Connect(g_newConnState)
        Dim role = oRepo.GetOne(roleId)
        If role Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return role
        End If
    End Function

    ''' <summary>
    ''' Unlike GetRole, a missing role yields False instead of an exception. A role id that does not
    ''' exist is therefore indistinguishable here from a role that is not built in.
    ''' </summary>
    Public Function RoleIsBuiltIn(roleId As Integer) As Boolean
        Dim oRepo As New ESRoleRepo
        oRepo.Connect(g_newConnState)
        Dim role = oRepo.GetOne(roleId)
        If role Is Nothing Then
            Return False
        Else
            Return role.BuiltIn
        End If
    End Function

    Public Function GetRoleGroups() As ESRoleGroups
        Dim oRepo As New ESRoleGroupRepo, oRoleGroup As ESRoleGroups
        oRepo.Connect(g_newConnState)

        ' The empty collection created here is replaced by the result of GetList on the next line,
        ' so a failed query still reaches the Nothing check as Nothing.
        oRoleGroup = New ESRoleGroups
        oRoleGroup = oRepo.GetList()
        If oRoleGroup Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oRoleGroup
        End If
    End Function

    ''' <summary>
    ''' Same flow as GetRoleGroups, reading every role class with no filter.
    ''' </summary>
    Public Function GetRoleClasses() As ESRoleClasses
        Dim oRepo As New ESRoleClassRepo, oRoleClasses As ESRoleClasses
        oRepo.Connect(g_newConnState)

        oRoleClasses = New ESRoleClasses
        oRoleClasses = oRepo.GetList()
        If oRoleClasses Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oRoleClasses
        End If
    End Function
#End Region

#Region "user"
    ''' <summary>
    ''' Lists designers visible to the current user by passing goUser's Id, DeptId and OrgId. goUser
    ''' must be populated before this is called.
    ''' </summary>
    Public Function GetDesigners() As ESUsers
        Dim oRepo As New ESUserRepo, oUsers As ESUsers
        oRepo.Connect(g_newConnState)

        oUsers = New ESUsers
        oUsers = oRepo.GetAllDesigner(goUser.Id, goUser.DeptId, goUser.OrgId)
        If oUsers Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oUsers
        End If
    End Function

    ''' <summary>
    ''' Forwards every filter to ESUserRepo.GetList in the same order. The ninth GetList argument,
    ''' between mgrId and needRoleNames, is fixed at False and is not exposed to callers.
    ''' </summary>
    Public Function GetUsers(Optional ByVal roleName As String = "", Optional ByVal roleId As Integer = 0, _
        Optional ByVal uType As Integer = -1, _
        Optional ByVal deptIds As String = "", Optional ByVal withSubDept As Boolean = False, _
        Optional ByVal inUserIds As String = "", _
        Optional ByVal validOnly As Boolean = False, Optional ByVal mgrId As Integer = 0, _
        Optional ByVal needRoleNames As Boolean = True) As ESUsers
        Dim oRepo As New ESUserRepo, oUsers As ESUsers
        oRepo.Connect(g_newConnState)

        oUsers = New ESUsers
        oUsers = oRepo.GetList(roleName, roleId, uType, deptIds, withSubDept, inUserIds, validOnly, mgrId, False, needRoleNames)
        If oUsers Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oUsers
        End If
    End Function


#End Region

#Region "datadomain"
    ''' <summary>
    ''' Returns all data domains with no filter and raises the repository's error text if the list
    ''' comes back as Nothing.
    ''' </summary>
    Public Function GetDataDomains() As ESDataDomains
        Dim oRepo As New ESDataDomainRepo, oDatadomains As ESDataDomains
        oRepo.Connect(g_newConnState)

        oDatadomains = New ESDataDomains
        oDatadomains = oRepo.GetAll()
        If oDatadomains Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oDatadomains
        End If
    End Function


#End Region

#Region "dbtable"

    ''' <summary>
    ''' Loads the simple field list of the table whose id is dtId through GetAllSimple.
    ''' </summary>
    Public Function GetSimpleFlds(ByVal dtId As Integer) As ESDBFields
        Dim oRepo As New ESDBFieldRepo, oFlds As ESDBFields
        oRepo.Connect(g_newConnState)

        oFlds = New ESDBFields
        oFlds = oRepo.GetAllSimple(dtId)
        If oFlds Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oFlds
        End If
    End Function

    ''' <summary>
    ''' Returns the tables a designer may use for one purpose, chosen by the three flags. At least
    ''' one flag must be True, or an exception is thrown before any connection is made.
    ''' </summary>
    Public Function GetTablesForDesigner(ByVal userId As Integer, _
       Optional ByVal qry As Boolean = False, Optional ByVal rewrite As Boolean = False, _
       Optional ByVal map As Boolean = False) As ESDBTables
        If Not qry And Not rewrite And Not map Then
            Throw New Exception("Error from SimpleQry.GetTablesForDesigner: One of qry/rewrite/map must be true.")
            Exit Function
        End If
        ' When PubFunc.ItemExists finds the current goUser.Id in the comma-separated
        ' g_oAclRule.DesignAllUserIds, the userId argument is replaced by 0 before the query. For
        ' example, with DesignAllUserIds "3,7" and goUser.Id 7, any userId passed in is ignored.
        If PubFunc.ItemExists(goUser.Id, g_oAclRule.DesignAllUserIds, ",") Then
            userId = 0
        End If

        Dim oRepo As New ESDBTableRepo, oDTs As ESDBTables
        oRepo.Connect(g_newConnState)

        oDTs = New ESDBTables
        ' When several flags are True, the first in the order qry, rewrite, map wins. For example,
        ' rewrite=True with map=True calls only GetAllForDesigner_Write.
        If qry Then
            oDTs = oRepo.GetAllForDesigner_Qry(userId)
        ElseIf rewrite Then
            oDTs = oRepo.GetAllForDesigner_Write(userId)
        ElseIf map Then
            oDTs = oRepo.GetAllForDesigner_Map(userId)
        End If
        If oDTs Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oDTs
        End If
    End Function

    ''' <summary>
    ''' Returns the repository's answer directly. No ErrNumber or ErrDescription check is done, so a
    ''' failed query surfaces only as whatever Boolean CheckDtExist returns.
    ''' </summary>
    Public Function CheckDtExists(ByVal dtName As String) As Boolean
        Dim oRepo As New ESDBTableRepo
        oRepo.Connect(g_newConnState)
        Return oRepo.CheckDtExist(dtName)
    End Function

    ''' <summary>
    ''' Passes the caller's table filter and the two loading flags to GetAll. By default fields are
    ''' loaded but the item named by withRts is not.
    ''' </summary>
    Public Function GetDBTables(filter As CESType_FilterTable, Optional ByVal withFlds As Boolean = True, _
                                Optional ByVal withRts As Boolean = False) As ESDBTables
        Dim oRepo As New ESDBTableRepo, oDTs As ESDBTables
        oRepo.Connect(g_newConnState)

        oDTs = New ESDBTables
        oDTs = oRepo.GetAll(filter, withFlds, withRts)
        If oDTs Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oDTs
        End If
    End Function

    ''' <summary>
    ''' Like CheckDtExists, this returns the repository result as is, with no error check after the
    ''' call.
    ''' </summary>
    Public Function CheckCanUseOpenquery(ByVal dts As ESDBTables) As Boolean
        Dim oRepo As New ESDBTableRepo
        oRepo.Connect(g_newConnState)
        Return oRepo.CheckCanUseOpenquery(dts)
    End Function

    ''' <summary>
    ''' Builds the table list from an XML string supplied by the caller through GetAllFromXml. The
    ''' repository is still connected first, as with every other lookup here.
    ''' </summary>
    Public Function GetCaxTablesFromXml(caxXml As String) As ESDBTables
        Dim oRepo As New ESDBTableRepo, oTables As ESDBTables
        oRepo.Connect(g_newConnState)
        oTables = New ESDBTables
        oTables = oRepo.GetAllFromXml(caxXml)
        If oTables Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oTables
        End If
    End Function
#End Region

#Region "dropdown standards"
    ''' <summary>
    ''' Wraps classId and designerId in a CESType_FilterDropdown. The 0 defaults are passed as
    ''' values, so their meaning is left to the repository.
    ''' </summary>
    Public Function GetDropdowns(Optional ByVal classId As Integer = 0, Optional ByVal designerId As Integer = 0) As ESStdDropdowns
        Dim oRepo As New ESStdDropdownRepo, oStdLists As ESStdDropdowns, oFilter As CESType_FilterDropdown
        oRepo.Connect(g_newConnState)

        oStdLists = New ESStdDropdowns
        oFilter = New CESType_FilterDropdown
        oFilter.ClassId = classId
        oFilter.DesignerId = designerId
        oStdLists = oRepo.GetAll(oFilter)
        If oStdLists Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oStdLists
        End If
    End Function

    ''' <summary>
    ''' Reuses the dropdown filter type for form controls. The class and designer filtering works
    ''' the same way as in GetDropdowns.
    ''' </summary>
    Public Function GetFormControls(Optional ByVal classId As Integer = 0, Optional ByVal designerId As Integer = 0) As ESStdFormControls
        Dim oRepo As New ESStdFormControlRepo, oStdLists As ESStdFormControls, oFilter As CESType_FilterDropdown
        oRepo.Connect(g_newConnState)

        oStdLists = New ESStdFormControls
        oFilter = New CESType_FilterDropdown
        oFilter.ClassId = classId
        oFilter.DesignerId = designerId
        oStdLists = oRepo.GetAll(oFilter)

        If oStdLists Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oStdLists
        End If
    End Function

    ''' <summary>
    ''' Omits the second GetAll argument so its default applies, and fixes the third at True.
    ''' </summary>
    Public Function GetStdLists(Optional ByVal classId As Integer = 0, Optional ByVal designerId As Integer = 0) As ESStdLists
        Dim oRepo As New ESStdListRepo, oStdLists As ESStdLists, oFilter As CESType_FilterDropdown
        oRepo.Connect(g_newConnState)

        oStdLists = New ESStdLists
        oFilter = New CESType_FilterDropdown
        oFilter.ClassId = classId
        oFilter.DesignerId = designerId
        oStdLists = oRepo.GetAll(oFilter, , True)

        If oStdLists Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oStdLists
        End If
    End Function

    ''' <summary>
    ''' The designer id here is a String defaulting to "0" and goes into a CESType_FilterWebApi.
    ''' This differs from the Integer designer ids the other standard lookups use.
    ''' </summary>
    Public Function GetWebApis(Optional ByVal classId As Integer = 0, Optional ByVal designerId As String = "0") As ESWebApis
        Dim oRepo As New ESWebApiRepo, oWebApis As ESWebApis, oFilter As CESType_FilterWebApi
        oRepo.Connect(g_newConnState)

        oWebApis = New ESWebApis
        oFilter = New CESType_FilterWebApi
        oFilter.ClassId = classId
        oFilter.DesignerId = designerId
        oWebApis = oRepo.GetAll(oFilter)

        If oWebApis Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oWebApis
        End If
    End Function


    ''' <summary>
    ''' Turns a filter stored as XML into a CESType_DataFilterCond holding one
    ''' CESType_DataFilterCondItem per child of the root element, in document order. An empty string
    ''' returns an empty condition without parsing. Malformed XML makes LoadXml throw.
    ''' </summary>
    Public Function DataFilterStr2Object(ByVal filter As String) As CESType_DataFilterCond
        Dim oCond As New CESType_DataFilterCond, oCondItem As CESType_DataFilterCondItem
        If filter = "" Then Return oCond
        Dim docXml As New Xml.XmlDocument
        docXml.LoadXml(filter)
        Dim el As Xml.XmlElement, rootNode As Xml.XmlElement, oAttribute As Xml.XmlAttribute
        rootNode = docXml.DocumentElement
        ' Each child node of the root is cast to XmlElement, so every child must be an element. A
        ' comment or text node directly under the root would fail the cast.
        For Each el In rootNode.ChildNodes
            oCondItem = New CESType_DataFilterCondItem
            ' Attribute names do not match the item fields one to one: v1 fills v and v2 fills v1.
            ' For example, an element with op1 ">", rtTName "T", rtfName "F" and v1 "5" gives op
            ' ">", TName "T", FName "F", v "5", v1 "", DateValueType 0, BaseType 2, and empty
            ' brackets and logic.
            oCondItem.op = _getNodeAttr(el, "op1", "=")
            oCondItem.TName = _getNodeAttr(el, "rtTName", "")
            oCondItem.FName = _getNodeAttr(el, "rtfName", "")
            oCondItem.v = _getNodeAttr(el, "v1", "")
            oCondItem.v1 = _getNodeAttr(el, "v2", "")
            ' The Integer default selects the Integer overload of _getNodeAttr. A missing or
            ' non-numeric itemData or dataType therefore falls back to 0 or 2.
            oCondItem.DateValueType = _getNodeAttr(el, "itemData", 0)
            oCondItem.BaseType = _getNodeAttr(el, "dataType", 2)
            oCondItem.LeftBracket = _getNodeAttr(el, "leftBracket", "")
            oCondItem.RightBracket = _getNodeAttr(el, "rightBracket", "")
            oCondItem.Logic = _getNodeAttr(el, "logic", "")
            oCond.CondList.Add(oCondItem)
        Next
        Return oCond
    End Function

    ''' <summary>
    ''' Returns the named attribute's text, or dftValue only when the attribute is absent.
    ''' GetAttribute alone returns an empty string for a missing attribute, so the GetNamedItem
    ''' check is what separates a missing attribute from one written as an empty value.
    ''' </summary>
    Public Function _getNodeAttr(ByVal node As Xml.XmlElement, ByVal attrName As String, ByVal dftValue As String) As String
        Dim s As String
        s = dftValue
        If node.Attributes.GetNamedItem(attrName) IsNot Nothing Then s = node.GetAttribute(attrName)
        Return s
    End Function

    ''' <summary>
    ''' Reads the attribute the same way, then parses it as an Integer. For example, "12" gives 12,
    ''' while "abc", an empty value or a missing attribute with default 2 all give 2, because a
    ''' failed TryParse returns dftValue.
    ''' </summary>
    Public Function _getNodeAttr(ByVal node As Xml.XmlElement, ByVal attrName As String, ByVal dftValue As Integer) As Integer
        Dim s As String, v As Integer
        s = dftValue.ToString
        If node.Attributes.GetNamedItem(attrName) IsNot Nothing Then s = node.GetAttribute(attrName)
        If Integer.TryParse(s, v) Then Return v
        Return dftValue
    End Function

#End Region

#Region "vba standards"
    ''' <summary>
    ''' Besides the class and designer ids, sets NotMultiFlds on the dropdown filter. It then passes
    ''' withDetail and a fixed True to GetAll.
    ''' </summary>
    Public Function GetStdTrees(Optional ByVal classId As Integer = 0, _
        Optional ByVal designerId As Integer = 0, Optional ByVal notMultiFlds As Boolean = False, _
        Optional ByVal withDetail As Boolean = False) As ESStdTrees
        Dim oRepo As New ESStdTreeRepo, oStdLists As ESStdTrees, oFilter As CESType_FilterDropdown
        oRepo.Connect(g_newConnState)

        oStdLists = New ESStdTrees
        oFilter = New CESType_FilterDropdown
        oFilter.ClassId = classId
        oFilter.DesignerId = designerId
        oFilter.NotMultiFlds = notMultiFlds
        oStdLists = oRepo.GetAll(oFilter, withDetail, True)

        If oStdLists Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oStdLists
        End If
    End Function

    ''' <summary>
    ''' Fetches a single tree by numeric id. The String overload below looks it up by name instead.
    ''' </summary>
    Public Function GetTree(ByVal id As Integer) As ESStdTree
        Dim oRepo As New ESStdTreeRepo, oTree As ESStdTree
        oRepo.Connect(g_newConnState)
        oTree = oRepo.GetOne(id)

        If oTree Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oTree
        End If
    End Function

    ''' <summary>
    ''' Chosen when a String is passed. It raises the repository's error text when no tree has that
    ''' name.
    ''' </summary>
    Public Function GetTree(ByVal name As String) As ESStdTree
        Dim oRepo As New ESStdTreeRepo, oTree As ESStdTree
        oRepo.Connect(g_newConnState)
        oTree = oRepo.GetOne(name)

        If oTree Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oTree
        End If
    End Function

    ''' <summary>
    ''' Builds a dropdown filter for fill standards. DesignerId, StdTypes and Name are always
    ''' copied, even when empty or 0.
    ''' </summary>
    Public Function GetFillStds(Optional stdType As CESEnum_StdType = 0, Optional exlcudeThisType As Boolean = False, _
                                Optional ByVal designerId As Integer = 0, Optional ByVal stdTypes As String = "", _
                                Optional ByVal stdName As String = "") As ESFillStds
        Dim oRepo As New ESFillStdRepo, oStds As ESFillStds, filter As CESType_FilterDropdown
        oRepo.Connect(g_newConnState)

        oStds = New ESFillStds
        filter = New CESType_FilterDropdown
        With filter
            ' The type and its exclude flag are applied only for a nonzero stdType. With the
            ' default 0, exlcudeThisType is ignored even if True, and neither filter field is set.
            If stdType <> 0 Then
                .stdType = stdType
                .StdTypeIsExcludeFilter = exlcudeThisType
            End If
            .DesignerId = designerId
            .StdTypes = stdTypes
            .Name = stdName
        End With

        oStds = oRepo.GetAll(filter)

        If oStds Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oStds
        End If
    End Function

    ''' <summary>
    ''' Same class and designer filtering as GetDropdowns, read through the 2D barcode repository.
    ''' </summary>
    Public Function Get2dBarcodes(Optional ByVal classId As Integer = 0, Optional ByVal designerId As Integer = 0) As ESStd2dBarCodes
        Dim oRepo As New ESStd2dBarCodeRepo, oStdLists As ESStd2dBarCodes, oFilter As CESType_FilterDropdown
        oRepo.Connect(g_newConnState)

        oStdLists = New ESStd2dBarCodes
        oFilter = New CESType_FilterDropdown
        oFilter.ClassId = classId
        oFilter.DesignerId = designerId
        oStdLists = oRepo.GetAll(oFilter)

        If oStdLists Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oStdLists
        End If
    End Function
#End Region

#Region "rule qrys"

    ''' <summary>
    ''' Builds a CESType_FilterRule from a rule id list and the ContainDisabled flag, then reads the
    ''' rule queries matching it.
    ''' </summary>
    Public Function GetRuleQrys(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleQrys
        Dim oRepo As New cRuleQryRepo, oList As cRuleQrys, filter As CESType_FilterRule
        oRepo.Connect(g_newConnState)

        oList = New cRuleQrys
        filter = New CESType_FilterRule
        filter.Ids = ruleIds
        filter.ContainDisabled = containDisabled
        oList = oRepo.GetAll(filter)

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' With fromLocalDB True the repository uses ConnectLocal on g_newConnState.db. Otherwise it
    ''' uses the normal Connect, so the same filter can be answered from either store.
    ''' </summary>
    Public Function GetRuleQrys(ByVal filter As CESType_FilterRule, Optional ByVal fromLocalDB As Boolean = False) As cRuleQrys
        Dim oRepo As New cRuleQryRepo, oList As cRuleQrys
        If fromLocalDB Then
            oRepo.ConnectLocal(g_newConnState.db)
        Else
            oRepo.Connect(g_newConnState)
        End If

        oList = New cRuleQrys
        oList = oRepo.GetAll(filter)

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Runs cRuleInsDTRepo.GetList with a caller-built rule filter and returns its cRuleInsDTs. A
    ''' Nothing result raises the repository's error text.
    ''' </summary>
    Public Function GetRulesMail(filter As CESType_FilterRule) As cRuleInsDTs
        Dim orepo As New cRuleInsDTRepo, list As cRuleInsDTs
        orepo.Connect(g_newConnState)
        list = New cRuleInsDTs
        list = orepo.GetList(filter)
        If list Is Nothing Then
            Throw New Exception(orepo.ErrDescription)
            Exit Function
        Else
            Return list
        End If
    End Function

    ''' <summary>
    ''' Reads rule items by id list. Failure is detected through ErrNumber, not by testing the
    ''' result for Nothing.
    ''' </summary>
    Public Function GetRuleInsDTs(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleInsDTs
        Dim oRepo As New cRuleInsDTRepo, oList As cRuleInsDTs
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        ' Because only ErrNumber is checked, a Nothing list returned with ErrNumber 0 is passed
        ' back to the caller as Nothing rather than raising.
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Same ErrNumber-based flow as GetRuleInsDTs, reading from cRuleUpdRepo.
    ''' </summary>
    Public Function GetRuleUpds(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleUpds
        Dim oRepo As New cRuleUpdRepo, oList As cRuleUpds
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Same id-list and ContainDisabled pattern, reading from cRuleDelDetailRepo. Any nonzero
    ''' ErrNumber becomes an exception.
    ''' </summary>
    Public Function GetRuleDelDetails(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleDelDetails
        Dim oRepo As New cRuleDelDetailRepo, oList As cRuleDelDetails
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Same pattern, reading from cRuleInsDetailRepo.
    ''' </summary>
    Public Function GetRuleInsDetails(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleInsDetails
        Dim oRepo As New cRuleInsDetailRepo, oList As cRuleInsDetails
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Same pattern, reading from cRuleNewCaseRepo.
    ''' </summary>
    Public Function GetRuleNewCases(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleNewCases
        Dim oRepo As New cRuleNewCaseRepo, oList As cRuleNewCases
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Same pattern, reading from cRuleDelCaseRepo.
    ''' </summary>
    Public Function GetRuleDelCases(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleDelCases
        Dim oRepo As New cRuleDelCaseRepo, oList As cRuleDelCases
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Same pattern, reading from cRuleNewWordRepo.
    ''' </summary>
    Public Function GetRuleNewWords(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleNewWords
        Dim oRepo As New cRuleNewWordRepo, oList As cRuleNewWords
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Same pattern, reading from cRuleWebApiWriterRepo.
    ''' </summary>
    Public Function GetRuleWebApiWriters(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleWebApiWriters
        Dim oRepo As New cRuleWebApiWriterRepo, oList As cRuleWebApiWriters
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Same pattern, reading from cRuleWebApiReaderRepo.
    ''' </summary>
    Public Function GetRuleWebApiReaders(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleWebApiReaders
        Dim oRepo As New cRuleWebApiReaderRepo, oList As cRuleWebApiReaders
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Reads rule procedures by id list. The overload below takes a full CESType_FilterRule
    ''' instead.
    ''' </summary>
    Public Function GetRuleProcedures(ByVal ruleIds As String, Optional ByVal containDisabled As Boolean = False) As cRuleProcedures
        Dim oRepo As New cRuleProceduresRepo, oList As cRuleProcedures
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetList(ruleIds, containDisabled)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)

        Return oList
    End Function

    ''' <summary>
    ''' Takes a prepared filter instead of an id string and uses the same ErrNumber check as the
    ''' id-list overload.
    ''' </summary>
    Public Function GetRuleProcedures(ByVal filter As CESType_FilterRule) As cRuleProcedures
        Dim oRepo As New cRuleProceduresRepo, oList As cRuleProcedures
        oRepo.Connect(g_newConnState)
        oList = oRepo.GetList(filter)
        If oRepo.ErrNumber <> 0 Then Throw New Exception(oRepo.ErrDescription)
        Return oList
    End Function

    ''' <summary>
    ''' Copies seven fields into a new CESType_FilterRule: Ids, Names, Op, rtIds, RuleType,
    ''' SuperRuleType and wftId. Any other field, such as ContainDisabled, keeps the new object's
    ''' default rather than the source's value.
    ''' </summary>
    Public Function GetNewVersionOfRuleFilter(ByVal filterVB6 As CESType_FilterRule) As CESType_FilterRule
        Dim orepo As New CESType_FilterRule
        With orepo
            .Ids = filterVB6.Ids
            .Names = filterVB6.Names
            .Op = filterVB6.Op
            .rtIds = filterVB6.rtIds
            .RuleType = filterVB6.RuleType
            .SuperRuleType = filterVB6.SuperRuleType
            .wftId = filterVB6.wftId
        End With
        Return orepo
    End Function
#End Region

#Region "rtts"

    ''' <summary>
    ''' Reads from the local database through ConnectLocal on g_newConnState.db. It differs from
    ''' GetRtts(rtId) only in that connection and in passing True as the last GetAll argument.
    ''' </summary>
    Public Function GetRttsFromLocalDB(ByVal rtId As String) As ESRtTables
        Dim oRepo As New ESRtTableRepo, oList As ESRtTables
        oRepo.ConnectLocal(g_newConnState.db)

        oList = New ESRtTables
        oList = oRepo.GetAll(rtId, True, False, False, True)    'bool copyall, bool LoadTables, bool includeDeleted, bool loadFields

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Server-side counterpart of GetRttsFromLocalDB, using the normal connection and False for the
    ''' last GetAll argument.
    ''' </summary>
    Public Function GetRtts(ByVal rtId As String) As ESRtTables
        Dim oRepo As New ESRtTableRepo, oList As ESRtTables
        oRepo.Connect(g_newConnState)

        oList = New ESRtTables

        oList = oRepo.GetAll(rtId, True, False, False, False)    'bool copyall, bool LoadTables, bool includeDeleted, bool loadFields

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Filter-based overload. It passes three fixed flags to a four-argument GetAll and raises the
    ''' repository's text when the result is Nothing.
    ''' </summary>
    Public Function GetRtts(filter As CESType_FilterRtTable) As ESRtTables
        Dim oRepo As New ESRtTableRepo, oList As ESRtTables
        oRepo.Connect(g_newConnState)

        oList = New ESRtTables

        oList = oRepo.GetAll(filter, True, False, False)

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

#End Region

#Region "tmps"
    ''' <summary>
    ''' Returns every Word template with no filter.
    ''' </summary>
    Public Function GetWordTmps() As ESTmpWords
        Dim oRepo As New ESTmpWordRepo, oList As ESTmpWords
        oRepo.Connect(g_newConnState)

        oList = New ESTmpWords

        oList = oRepo.GetAll()

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Forwards the designer id and all six Boolean flags to GetAllForDesigner. Unlike
    ''' GetTablesForDesigner, it neither requires a flag to be set nor applies the DesignAllUserIds
    ''' override.
    ''' </summary>
    Public Function GetTmps(ByVal designerId As Integer, _
                            Optional ByVal dgn As Boolean = False, _
                            Optional ByVal qry As Boolean = False, _
                            Optional ByVal rewrite As Boolean = False, _
                            Optional ByVal map As Boolean = False, _
                            Optional ByVal simple As Boolean = False, _
                            Optional ByVal withWorkflow As Boolean = False) As cTmps
        Dim oRepo As New cTmpRepo, oList As cTmps
        oRepo.Connect(g_newConnState)

        oList = New cTmps

        oList = oRepo.GetAllForDesigner(designerId, dgn, qry, rewrite, map, simple, withWorkflow)

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Called with no arguments, this overload is used because all its parameters are optional.
    ''' When withWorkflow is True, GetAll_WithWorkflow runs and classId is ignored. Otherwise GetAll
    ''' receives an empty first argument and the classId.
    ''' </summary>
    Public Function GetTmps(Optional withWorkflow As Boolean = False, Optional ByVal classId As Integer = 0) As cTmps
        Dim oRepo As New cTmpRepo, oList As cTmps
        oRepo.Connect(g_newConnState)

        oList = New cTmps
        If withWorkflow Then
            oList = oRepo.GetAll_WithWorkflow()
        Else
            oList = oRepo.GetAll("", classId)
        End If

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Counterpart of GetTmps(True), calling GetAll_WithoutWorkflow with no class filter.
    ''' </summary>
    Public Function GetTmps_WithoutWorkflow() As cTmps
        Dim oRepo As New cTmpRepo, oList As cTmps
        oRepo.Connect(g_newConnState)

        oList = New cTmps
        oList = oRepo.GetAll_WithoutWorkflow()

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Lists templates for a user and an agent id. canFill defaults to True and goes straight to
    ''' GetAll.
    ''' </summary>
    Public Function GetTmps(ByVal userId As Integer, ByVal agentId As Integer, _
                            Optional ByVal canFill As Boolean = True) As cTmps
        Dim oRepo As New cTmpRepo, oList As cTmps
        oRepo.Connect(g_newConnState)

        oList = New cTmps

        oList = oRepo.GetAll(userId, agentId, canFill)

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Returns all template classes as a flat list.
    ''' </summary>
    Public Function GetTmpClasses() As ESTmpClasss
        Dim oRepo As New ESTmpClassRepo, oClasses As ESTmpClasss
        oRepo.Connect(g_newConnState)

        oClasses = New ESTmpClasss
        oClasses = oRepo.GetAll()

        If oClasses Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oClasses
        End If
    End Function

    ''' <summary>
    ''' Unlike the other user-scoped lookups, the tree is built for g_newConnState.loginInfo.userId
    ''' rather than goUser.Id.
    ''' </summary>
    Public Function GetTmpClassTree() As ESTmpClasss
        Dim oRepo As New ESTmpClassRepo, oClasses As ESTmpClasss
        oRepo.Connect(g_newConnState)

        oClasses = New ESTmpClasss
        oClasses = oRepo.GetTree(g_newConnState.loginInfo.userId)

        If oClasses Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oClasses
        End If
    End Function

    ''' <summary>
    ''' Gets the designer's menus for the chosen purposes. It applies the same DesignAllUserIds
    ''' override as GetTablesForDesigner, but without its check that a flag is set, so all-False
    ''' flags reach GetAllOfDesigner unchanged.
    ''' </summary>
    Public Function GetMenuOfDesigner(ByVal userId As Integer, _
                            Optional ByVal qry As Boolean = False, _
                            Optional ByVal rewrite As Boolean = False, _
                            Optional ByVal map As Boolean = False) As cMenus
        If PubFunc.ItemExists(goUser.Id, g_oAclRule.DesignAllUserIds, ",") Then
            userId = 0
        End If

        Dim oRepo As New cMenuRepo, oList As cMenus
        oRepo.Connect(g_newConnState)

        oList = New cMenus

        oList = oRepo.GetAllOfDesigner(userId, qry, rewrite, map)

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

#End Region

#Region "objects: bo/vo"
    ''' <summary>
    ''' The ParamArray enum values are joined as their integer values separated by commas. For
    ''' example, two members whose values are 1 and 3 give "1,3", and no values give "". This string
    ''' becomes ObjTypes in the filter passed to GetAllForDesigner.
    ''' </summary>
    Public Function GetAllBOsForDesigner(ByVal opType As Integer, ByVal userId As Integer, _
        ByVal classId As Integer, ParamArray objType() As CESEnum_objType) As cBOs
        Dim filter As CESType_FilterObj, sObjTypes As String
        sObjTypes = ""
        For i = 0 To objType.Length - 1
            If i > 0 Then sObjTypes += ","
            sObjTypes += CInt(objType(i)).ToString
        Next
        Dim oRepo As New cBORepo, oList As cBOs
        oRepo.Connect(g_newConnState)

        ' OpType, ObjTypes, UserId and rtClassId are the only filter fields set here, so any other
        ' CESType_FilterObj field keeps its default.
        With filter
            .OpType = opType
            .ObjTypes = sObjTypes
            .UserId = userId
            .rtClassId = classId
        End With
        oList = New cBOs

        oList = oRepo.GetAllForDesigner(filter)

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Takes a fully prepared filter and skips the object-type joining done by the ParamArray
    ''' overload.
    ''' </summary>
    Public Function GetAllBOsForDesigner(ByVal filter As CESType_FilterObj) As cBOs
        Dim oRepo As New cBORepo, oList As cBOs
        oRepo.Connect(g_newConnState)

        oList = New cBOs

        oList = oRepo.GetAllForDesigner(filter)

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

    ''' <summary>
    ''' Builds the filter exactly as GetAllBOsForDesigner does but calls GetAll instead of
    ''' GetAllForDesigner.
    ''' </summary>
    Public Function GetAllBOs(ByVal opType As Integer, ByVal userId As Integer, _
        ByVal classId As Integer, ParamArray objType() As CESEnum_objType) As cBOs
        Dim filter As CESType_FilterObj, sObjTypes As String
        sObjTypes = ""
        For i = 0 To objType.Length - 1
            If i > 0 Then sObjTypes += ","
            sObjTypes += CInt(objType(i)).ToString
        Next
        Dim oRepo As New cBORepo, oList As cBOs
        oRepo.Connect(g_newConnState)

        With filter
            .OpType = opType
            .ObjTypes = sObjTypes
            .UserId = userId
            .rtClassId = classId
        End With
        oList = New cBOs

        oList = oRepo.GetAll(filter)

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function

#End Region

#Region "acl, AdminLimit"
    ''' <summary>
    ''' Reads the ACL rule and reports the current user's scope through two ByRef values. rootDeptId
    ''' is -1 when no department limit applies, otherwise goUser's DeptId or OrgId.
    ''' sameRoleWithCurrentUser is True only when RWRoleSet is 1.
    ''' </summary>
    Public Sub AssignTmpAuth2(ByRef rootDeptId As Integer, ByRef sameRoleWithCurrentUser As Boolean)
        Dim oRepo As New ESGlobalSafeRepo, oAclRule As CESType_AclRule
        Dim ouser As Object
        Dim userRepo As New ESUserRepo
        userRepo.Connect(g_newConnState)
        ' ouser is declared As Object, so LinkId below is resolved by late binding at run time.
        ouser = userRepo.GetOne(g_newConnState.loginInfo.userId, , False)
        ' A positive LinkId makes the ACL repository connect with the extra "ESSystem" argument.
        ' Otherwise it uses the plain shared connection.
        If ouser.LinkId > 0 Then
            oRepo.Connect(g_newConnState, "ESSystem")
        Else
            oRepo.Connect(g_newConnState)
        End If

        oAclRule = oRepo.GetAclRule
        If oAclRule Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Sub
        End If
        ' The defaults are assigned only after the rule is loaded, so if the lookup throws, the
        ' caller's variables keep their previous values.
        rootDeptId = -1
        sameRoleWithCurrentUser = False

        ' An RWScope of 0 returns immediately with the -1 and False defaults.
        If oAclRule.RWScope = 0 Then Exit Sub

        ' For example, RWScope 1, RWDeptSet 2 and RWRoleSet 0 give rootDeptId = goUser.OrgId and
        ' sameRoleWithCurrentUser = False. Any RWDeptSet other than 1 or 2 leaves -1.
        If oAclRule.RWDeptSet = 1 Then
            rootDeptId = goUser.DeptId
        ElseIf oAclRule.RWDeptSet = 2 Then
            rootDeptId = goUser.OrgId
        End If

        If oAclRule.RWRoleSet = 1 Then
            sameRoleWithCurrentUser = True
        End If
    End Sub

    ''' <summary>
    ''' Delegates to g_oEMnew. A non-empty error message is shown with EchoMsg rather than thrown,
    ''' and the flag returned by the call is passed back either way.
    ''' </summary>
    Public Function UseNewVersionOfSaveForm(ByVal rtId As String, ByVal wftId As Integer) As Boolean
        Dim errMsg As String = ""
        Dim bNew As Boolean = False
        bNew = g_oEMnew.UseNewVersionOfSaveForm(rtId, wftId, errMsg)

        If errMsg <> "" Then EchoMsg(errMsg)
        Return bNew
    End Function

    Public Sub DumpSqlite(ByVal flag As String)
    End Sub

    Public Sub Debug_PromptNewVersion()
        EchoMsg("new version")
    End Sub

#End Region

#Region "menu"
    ''' <summary>
    ''' Banner failures are detected through ErrNumber. As with the rule item lookups, a Nothing
    ''' list with ErrNumber 0 is returned as is.
    ''' </summary>
    Public Function GetBanners(ByVal builtIn As Integer, Optional ByVal userId As Integer = 0) As cESBanners
        Dim oList As New cESBanners, oRepo As New cESBannerRepo
        oRepo.Connect(g_newConnState)

        oList = oRepo.GetAll(builtIn, userId)
        If oRepo.ErrNumber <> 0 Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        End If
        Return oList
    End Function
#End Region

#Region "cad cax writer/reader"
    ''' <summary>
    ''' Returns the CAx writers registered for one document type and raises the repository's error
    ''' text when the list is Nothing.
    ''' </summary>
    Public Function GetAllCAxWriter(docType As CESEnum_CaxDocType) As cRuleCadWriters
        Dim orepo As New cRuleCadWriterRepo, writers As cRuleCadWriters
        orepo.Connect(g_newConnState)
        writers = New cRuleCadWriters
        writers = orepo.GetAll(docType)
        If writers Is Nothing Then
            Throw New Exception(orepo.ErrDescription)
            Exit Function
        Else
            Return writers
        End If
    End Function
#End Region

#Region "data source"

    ''' <summary>
    ''' Reads every data source through ESDataSourceRepo with no filter.
    ''' </summary>
    Public Function GetAllDataSource() As cESDataSources
        Dim oRepo As New ESDataSourceRepo, oSources As cESDataSources
        oRepo.Connect(g_newConnState)

        oSources = New cESDataSources
        oSources = oRepo.GetAll()
        If oSources Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
        Else
            Return oSources
        End If
    End Function

#End Region

#Region "webapi class"
    ''' <summary>
    ''' Enum-typed overload. A stdType of 0 is passed to GetAll as a value, not treated as "no
    ''' filter" here.
    ''' </summary>
    Public Function GetAllStdClass(Optional ByVal stdType As CESEnum_StdType = 0) As ESStdClass
        Dim orepo As New ESStdClassRepo, list As ESStdClass
        orepo.Connect(g_newConnState)
        list = New ESStdClass
        list = orepo.GetAll(stdType)
        If list Is Nothing Then
            Throw New Exception(orepo.ErrDescription)
            Exit Function
        Else
            Return list
        End If
    End Function

    ''' <summary>
    ''' Returns every web API class with no filter.
    ''' </summary>
    Public Function GetAllWebApiClass() As ESWebApiClass
        Dim orepo As New ESWebApiClassRepo, list As ESWebApiClass
        orepo.Connect(g_newConnState)
        list = New ESWebApiClass
        list = orepo.GetAll()
        If list Is Nothing Then
            Throw New Exception(orepo.ErrDescription)
            Exit Function
        Else
            Return list
        End If
    End Function

    ''' <summary>
    ''' String overload that passes a list of standard types to GetAll instead of a single enum
    ''' value.
    ''' </summary>
    Public Function GetAllStdClass(Optional ByVal stdTypes As String = "") As ESStdClass
        Dim orepo As New ESStdClassRepo, list As ESStdClass
        orepo.Connect(g_newConnState)
        list = New ESStdClass
        list = orepo.GetAll(stdTypes)
        If list Is Nothing Then
            Throw New Exception(orepo.ErrDescription)
            Exit Function
        Else
            Return list
        End If
    End Function
#End Region

#Region "views classs"
    ''' <summary>
    ''' Returns all view classes and raises the repository's error text when the list is Nothing.
    ''' </summary>
    Public Function GetAllViewClass() As ESViewClass
        Dim oRepo As New ESViewClassRepo, oList As ESViewClass
        oRepo.Connect(g_newConnState)

        oList = New ESViewClass
        oList = oRepo.GetAll()

        If oList Is Nothing Then
            Throw New Exception(oRepo.ErrDescription)
            Exit Function
        Else
            Return oList
        End If
    End Function
#End Region

#Region "sheet props"
    ''' <summary>
    ''' Failure is judged by a non-empty ErrDescription and raised through Err.Raise with number -1,
    ''' whatever the repository's own ErrNumber is. With no error text, the result is returned even
    ''' if it is Nothing.
    ''' </summary>
    Public Function GetWaterMarking(ByVal rtId As String, ByVal sheetId As Integer) As ESWaterMarking
        Dim oRepo As New ESSheetPropRepo, oWtMk As ESWaterMarking
        oRepo.Connect(g_newConnState)
        oWtMk = oRepo.GetWaterMarking(rtId, sheetId)
        If Not String.IsNullOrEmpty(oRepo.ErrDescription) Then Err.Raise(-1, , oRepo.ErrDescription)
        Return oWtMk
    End Function

#End Region

#Region "oplogs"

    ''' <summary>
    ''' Returns the operation groups for one rtId. GetAll receives rtId directly, and a Nothing list
    ''' is raised with the repository's own error number and text.
    ''' </summary>
    Public Function GetOpGrps(ByVal rtId As String) As List(Of cTmpOpGroup)
        Dim oRepo As New cTmpOpGroupRepo, f As CESType_FilterRule, oList As List(Of cTmpOpGroup)
        oRepo.Connect(g_newConnState)
        f = New CESType_FilterRule
        f.rtIds = rtId
        oList = oRepo.GetAll(rtId)
        If oList Is Nothing Then
            Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
        End If
        Return oList
    End Function
#End Region

#Region "rules"
    ''' <summary>
    ''' rtIds is always set, while Ids is set only for a non-empty ruleIds. An empty ruleIds
    ''' therefore leaves Ids at its default instead of filtering by an empty list.
    ''' </summary>
    Public Function GetRules(ByVal rtId As String, Optional ByVal ruleIds As String = "") As cRules
        Dim oRepo As New cRuleBaseRepo, f As CESType_FilterRule, oList As cRules
        oRepo.Connect(g_newConnState)
        f = New CESType_FilterRule
        f.rtIds = rtId
        If Not String.IsNullOrEmpty(ruleIds) Then
            f.Ids = ruleIds
        End If
        oList = oRepo.GetAll(f)
        If oList Is Nothing Then
            Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
        End If
        Return oList
    End Function

#End Region

#Region "forms, others"
    ''' <summary>
    ''' Returns the template's Name for an rtId. A missing template is raised with the repository's
    ''' error number and text before Name is read.
    ''' </summary>
    Public Function GetRtName(ByVal rtId As String) As String
        Dim orepo As New cTmpRepo, t As cTmp
        orepo.Connect(g_newConnState)
        t = orepo.GetOne(rtId)
        If t Is Nothing Then
            Err.Raise(orepo.ErrNumber, , orepo.ErrDescription)
        End If
        Return t.Name
    End Function

    ''' <summary>
    ''' Connects with the state passed in rather than the shared g_newConnState, then returns the
    ''' login rule or raises the repository's error number and text.
    ''' </summary>
    Public Function GetLoginRule(st As CESTypeConnState) As CESType_LoginRule
        Dim orepo As New ESGlobalSafeRepo, r As CESType_LoginRule
        orepo.Connect(st)
        r = orepo.GetLoginRule
        If r Is Nothing Then
            Err.Raise(orepo.ErrNumber, , orepo.ErrDescription)
        End If
        Return r
    End Function
#End Region

End Module
