' Serves a picker in which people are chosen by department or by role, shown as a checkbox tree.
' The first request reads the query string into ViewState and hidden fields, builds the department
' tree through SelDept, buildTree and showTree, and registers a client script that hands the
' preselected names and ids to showUsersToList. Switching cboDR on a postback rebuilds the
' selected-users list from hidden fields and swaps the tree between departments and roles, filling
' cboDept in role mode. Tree node values are "T_" followed by a department or role id.
Imports ESCal3
Imports ESCore3
Imports ESDm
Imports ESCommon

Namespace ESWeb10.ESWeb10
Partial Public Class selUser1
    Inherits ESBasePage

    '添加type为treeview 的用户选择组件
    Public Structure nodeValue
        ''' <summary>
        ''' parent and children hold hash keys of the form T_ plus an id; because nodeValue is a
        ''' Structure, a copy read from the Hashtable must be stored back after any change.
        ''' </summary>
        Dim parent As String
        Dim children() As String
        Dim text As String
    End Structure
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strScript As String

        If Session.Item("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        Else
            If Not (mRm Is Nothing) Then
                Me.Page.DataBind()
            End If
        End If
        'Put user code to initialize the page here
        If Not Me.IsPostBack Then
            InitData()
            SelDept()
            ' JavaScriptStringEncode keeps quotes inside names or ids from breaking the
            ' single-quoted arguments of the generated call.
            strScript = "showUsersToList('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(ViewState("userNames"))) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(ViewState("userIds"))) & "');"
            errWindow.innerScript(Me, strScript, "JavaScript", "showMsgClientScript", True, 1)
        Else
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If
        End If
    End Sub

    Private Sub InitData()
        ViewState("ExceptCom") = Request.QueryString("ExceptCom")
        ViewState("Roles") = Request.QueryString("Roles")
        ViewState("Depts") = Request.QueryString("Depts")
        ViewState("rtId") = Request.QueryString("rtId")
        ViewState("userIds") = Request.QueryString("userIds")
        ' Only the names are URL-decoded; the ids are stored as they arrive.
        ViewState("userNames") = Server.UrlDecode(Request.QueryString("userNames"))
        ViewState("tId") = Request.QueryString("tId")
        hidtId.Value = ViewState("tId")

        hidDepts.Value = ViewState("Depts")
        hidRoles.Value = ViewState("Roles")
        'cboDR
        With cboDR
            .Items.Add(New ListItem(mRm.GetString("S00604"), "Dept"))
            .Items.Add(New ListItem(mRm.GetString("S00605"), "Role"))
        End With
        With cboDept
            .Items.Add(New ListItem(mRm.GetString("S00606"), "all"))
        End With

    End Sub
    ''添加一个procedure,通过部门获取责任
    ''
    Private Sub SelDept()
        Dim oHash As New Hashtable
        Dim sParthash As String



        Dim colDepts As New ESDepts
        Try
            ''获取最上级部门
            colDepts = SimpleQry.GetDeptsById(thisConn.m_stateForEsCore3, ViewState("Depts"))
            If colDepts.Count = 0 Then
                Exit Sub
            End If
            Dim t As Integer
            For t = 0 To colDepts.Count - 1
                If t = 0 Then
                    ' The first department's parent key becomes the root, and only departments
                    ' reachable from it are drawn; depts 5 (parent 1) and 7 (parent 5) give T_1 to
                    ' T_5 to T_7, so T_5 is drawn with child T_7.
                    sParthash = "T_" & CType(colDepts.Item(t), ESDept).SuperId
                End If
                Call buildTree(oHash, "T_" & CType(colDepts.Item(t), ESDept).Id, "T_" & CType(colDepts.Item(t), ESDept).SuperId, CType(colDepts.Item(t), ESDept).Name)
            Next

            ' oHash always contains this key, because buildTree adds each parent key even when
            ' that parent is not itself a listed department.
            Dim oNode As nodeValue = oHash.Item(sParthash)
            Dim vstr As String

            tvTreeView.Nodes.Clear()
            For Each vstr In oNode.children
                showTree(tvTreeView.Nodes, oHash, vstr)
            Next
        Catch e As Exception
            Throw New Exception(e.ToString)
        Finally
            colDepts = Nothing
        End Try

    End Sub
    '构建nodes 对象树
    Private Sub buildTree(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        Dim oFNode As nodeValue
        Dim oNode As nodeValue
        Dim kRet As Boolean = True
        Dim fKret As Boolean = True
        ' A missing key gets an empty nodeValue placeholder, so a child may arrive before its
        ' parent and still be linked when the parent comes.
        If oHash.ContainsKey(sKey) = False Then
            oHash.Add(sKey, oNode)
            kRet = False
        End If
        If oHash.ContainsKey(sFKey) = False Then
            oHash.Add(sFKey, oFNode)
            fKret = False
        End If
        ' The method returns here only if both keys already existed and sKey already has its
        ' parent, i.e. this department was placed before.
        If kRet And fKret AndAlso Not CType(oHash.Item(sKey), nodeValue).parent Is Nothing Then
            Return
        End If
        ' The Hashtable returns a boxed copy of the structure, so the edits below take effect only
        ' when written back at the end.
        oNode = oHash.Item(sKey)
        oNode.parent = sFKey
        oNode.text = sText
        oFNode = oHash.Item(sFKey)

        If oFNode.children Is Nothing Then
            ' The children array grows by one slot per child, keeping the order in which
            ' departments were returned.
            ReDim oFNode.children(0)
        Else
            ReDim Preserve oFNode.children(UBound(oFNode.children) + 1)
        End If

        oFNode.children(UBound(oFNode.children)) = sKey
        oHash.Item(sKey) = oNode
        oHash.Item(sFKey) = oFNode


    End Sub
    '根据nodes 结构，生成tree控件上的树结构
    Public Sub showTree(ByVal nodes As TreeNodeCollection, ByRef oNodes As Hashtable, ByVal oRootKey As String)
        ' A key not in the hash adds no node.
        If oNodes.ContainsKey(oRootKey) = False Then
            Return
        End If
        Dim newNode As New TreeNodeEx(), sKey As String
        Dim oNode As nodeValue
        oNode = oNodes.Item(oRootKey)
        newNode.Text = oNode.text : newNode.Value = oRootKey
        newNode.ShowCheckBox() = True
        newNode.Expanded() = True
        nodes.Add(newNode)
        If oNode.children Is Nothing Then
            ' Target records whether the node has children: leaf for none, nonLeaf otherwise.
            newNode.Target = "leaf"
            Return
        Else
            newNode.Target = "nonLeaf"
        End If
        ' Recursion depth equals the depth of the department hierarchy; each child goes under the
        ' node just created.
        For Each sKey In oNode.children
            showTree(newNode.ChildNodes, oNodes, sKey)
        Next
    End Sub

    Private Sub SelRole()
        Dim oHash As New Hashtable
        Dim colRoles As ESRoles

        Try
            ' Role mode fills cboDept with the listed departments before the flat role list
            ' replaces the tree.
            BuildCboDept()
            colRoles = SimpleQry.GetRoles(thisConn.m_stateForEsCore3, ViewState("Roles"))
            If colRoles.Count = 0 Then Exit Sub
            Dim objRole As ESRole
            Dim newNode As TreeNodeEx
            tvTreeView.Nodes.Clear()
            For i As Integer = 0 To colRoles.Count - 1
                objRole = colRoles.Item(i)
                newNode = New TreeNodeEx
                ' Roles form a flat list of checkbox nodes with no children, valued T_ plus the
                ' role id.
                newNode.Value() = "T_" & objRole.Id
                newNode.Text() = objRole.Name
                newNode.ShowCheckBox() = True
                newNode.Expanded() = True
                tvTreeView.Nodes.Add(newNode)
                objRole = Nothing
            Next

        Catch e As Exception
            Throw New Exception(e.ToString)
        Finally
            colRoles = Nothing
        End Try
    End Sub
    Private Sub BuildCboDept()
        Dim colDepts As New ESDepts
        Dim i As Integer
        Try
            colDepts = SimpleQry.GetDeptsById(thisConn.m_stateForEsCore3, ViewState("Depts"))

            If colDepts.Count = 0 Then Exit Sub

            For i = 0 To colDepts.Count - 1
                ' Departments are de-duplicated by name; each item's value is the department Id.
                If cboDept.Items.FindByText(CType(colDepts.Item(i), ESDept).Name) Is Nothing Then
                    cboDept.Items.Add(New ListItem(CType(colDepts.Item(i), ESDept).Name, CType(colDepts.Item(i), ESDept).Id))
                End If

            Next
        Catch e As Exception
            Throw New Exception(e.ToString)
        Finally
            colDepts = Nothing
        End Try
    End Sub

    Private Sub cboDR_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboDR.SelectedIndexChanged
        Dim arrayUsers() As String
        Dim arrayIds() As String
        Dim i As Integer
        lstSelUsers.Items.Clear()

        ' hidUsers and hidIds hold parallel comma-separated lists, so the i-th name pairs with the
        ' i-th id; hidIds needs at least as many entries as hidUsers.
        If hidUsers.Value <> "" Then

            arrayUsers = Trim(hidUsers.Value).Split(",")
            arrayIds = Trim(hidIds.Value).Split(",")

            For i = 0 To arrayUsers.Length - 1
                lstSelUsers.Items.Add(New ListItem(arrayUsers(i), arrayIds(i)))
            Next
        End If
        ' cboDept is reset to only the all entry on every switch, and only role mode enables and
        ' refills it.
        cboDept.Items.Clear()
        cboDept.Items.Add(New ListItem(mRm.GetString("S00606"), "all"))
        If cboDR.SelectedIndex = 0 Then
            cboDept.Enabled = False
            SelDept()
        ElseIf cboDR.SelectedIndex = 1 Then
            cboDept.Enabled = True
            SelRole()
        Else
            cboDept.Enabled = False
            Exit Sub
        End If

    End Sub

    Private Sub cboDept_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboDept.SelectedIndexChanged
        ' A department change only sets an onclick attribute named initTree; no list or tree is
        ' rebuilt on the server.
        cboDept.Attributes.Add("onclick", "initTree")
    End Sub


End Class
End Namespace
