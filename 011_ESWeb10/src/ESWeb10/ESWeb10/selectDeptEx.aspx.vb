' Builds a department picker tree on the first request of a page visit. It loads the department
' list either through the session's connection or, when the query string asks for no connection,
' through a temporary connection opened from the svr, db and Port values. Page_Load decides which
' mode applies and keeps it in ViewState, and InitData copies query options into ViewState, hidden
' fields and m_bNoMulti. BuildTree then loads the departments, BuildData links them in a Hashtable
' of nodeValue entries, GetRootNode finds the top-level keys, and showTree adds TreeNodeEx nodes
' recursively, preselecting the ids given in the dept parameter.
Option Explicit On
Imports ESWeb10.ESWeb10
Imports ESBasePage
Imports WebPubFunc
Imports ESCalCln10
Namespace ESWeb10.ESWeb10
Partial Public Class sysSelectDepts
    Inherits ESBasePage
    ''' <summary>
    ''' Defaults to True; InitData overwrites it from the noMulti query value on the first request,
    ''' and showTree reads it to choose between checkboxes and plain selection.
    ''' </summary>
    Private m_bNoMulti As Boolean = True
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Dim port As Integer
        Dim server As String = ""
        Dim db As String = ""

        If Not Page.IsPostBack Then
            ' Pre-login mode needs noConn equal to "1" and the svr value passing f_itemExists
            ' against the Server setting; anything else falls back to the session connection.
            If Not Request.QueryString("noConn") Is Nothing AndAlso Request.QueryString("noConn") = "1" AndAlso f_itemExists(Request.QueryString("svr"), GetSettings("Server", "")) Then
                ViewState.Add("Logined", False)
            Else
                ViewState.Add("Logined", True)
            End If
            If Not Request.QueryString("svr") Is Nothing Then
                server = Request.QueryString("svr")
            End If
            If Not Request.QueryString("db") Is Nothing Then
                db = Request.QueryString("db")
            End If
            ' Uses "7777" when the setting is absent; CInt throws if the stored text is not
            ' numeric.
            port = CInt(GetSettings("Port", "7777"))
        End If
        ' ViewState carries the mode across postbacks, so a logged-in page without Session("conn")
        ' stops here on every request, before binding or building the tree.
        If (CBool(ViewState("Logined"))) Then
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, CStr(3859), mRm.GetString("S00272"), True)
                Exit Sub
            End If
        End If

        If Not mRm Is Nothing Then
            Page.DataBind()
        End If
        ' server, port and db are filled only on the first request, which is also the only time
        ' BuildTree uses them.
        If Not (Page.IsPostBack) Then
            InitData()
            BuildTree(server, port, db)
        End If

    End Sub
    Private Sub InitData()
        If Not Request.QueryString("dept") Is Nothing Then
            ViewState("dept") = Server.UrlDecode(Request.QueryString("dept"))
        Else
            ViewState("dept") = ""
        End If
        hidDeptids.Value = CStr(ViewState("dept"))
        If Not Request.QueryString("rootDeptId") Is Nothing Then
            ViewState("rootDeptId") = Request.QueryString("rootDeptId")
        Else
            ViewState("rootDeptId") = ""
        End If
        If Not Request.QueryString("noMulti") Is Nothing Then
            hidnoMulti.Value = Request.QueryString("noMulti")
        Else
            hidnoMulti.Value = ""
        End If

        ' Any value other than "1", including a missing parameter, turns on multi-selection with
        ' checkboxes.
        m_bNoMulti = (hidnoMulti.Value = "1")
        If Not Request.QueryString("isAllowOuter") Is Nothing Then
            ViewState("isAllowOuter") = (Request.QueryString("isAllowOuter") = "1")
        Else
            ViewState("isAllowOuter") = False
        End If
        If Not Request.QueryString("onlyOuter") Is Nothing Then
            ViewState("onlyOuter") = (Request.QueryString("onlyOuter") = "1")
        Else
            ViewState("onlyOuter") = False
        End If

        If CBool(ViewState("Logined")) Then
            ' A department admin who is not a full admin is limited to chargeDeptId, whatever
            ' rootDeptId the query gave.
            If thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin And Not thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
                ViewState("rootDeptId") = thisConn.m_stateForEsCore3.loginInfo.chargeDeptId
            End If
        End If
    End Sub
    Private Sub BuildTree(server As String, port As Integer, db As String)
        Dim depts As ESDepts = New ESDepts
        Dim deptDbo As ESDeptRepo = New ESDeptRepo()
        Dim nodeColl As Hashtable = New Hashtable
        Dim state As CESTypeConnState
        Dim isDeptAdmin As Boolean
        Try
            ' state is assigned only in this branch, and the Finally block closes it only under
            ' the same condition.
            If Not ViewState("Logined") Then
                state = DBHelper.GetConnBeforeLogin(server, port, db, "")
                deptDbo.Connect(state, "", "")
            Else
                deptDbo.Connect(thisConn.m_stateForEsCore3, "", "")
            End If
            ' The flags choose the first GetList argument: isAllowOuter with onlyOuter passes 1,
            ' isAllowOuter alone passes -1, and no isAllowOuter passes 0. After each call a
            ' nonzero ErrNumber shows the error and stops.
            If (CBool(ViewState("isAllowOuter"))) Then
                If CBool(ViewState("onlyOuter")) Then
                    depts = deptDbo.GetList(1, ViewState("rootDeptId"))
                    If (deptDbo.ErrNumber <> 0) Then
                        errWindow.errDebug(Me, deptDbo.ErrNumber, deptDbo.ErrDescription, True)
                        Exit Sub
                    End If
                Else
                    depts = deptDbo.GetList(-1, ViewState("rootDeptId"))
                    If (deptDbo.ErrNumber <> 0) Then
                        errWindow.errDebug(Me, deptDbo.ErrNumber, deptDbo.ErrDescription, True)
                        Exit Sub
                    End If
                End If
            Else
                depts = deptDbo.GetList(0, ViewState("rootDeptId"))
                If (deptDbo.ErrNumber <> 0) Then
                    errWindow.errDebug(Me, deptDbo.ErrNumber, deptDbo.ErrDescription, True)
                    Exit Sub
                End If
            End If
            If depts.Count = 0 Then
                Exit Sub
            End If
            Dim i As Integer
            For i = 0 To depts.Count - 1
                With depts.Item(i)
                    ' The O and T prefixes stop an outer and an internal department with the same
                    ' Id from sharing one Hashtable entry; Id 4 becomes "O4" or "T4", and its
                    ' parent key gets the same prefix.
                    If (.IsOuter) Then
                        BuildData(nodeColl, "O" & CStr(.Id), "O" & CStr(.SuperId), .Name)
                    Else
                        BuildData(nodeColl, "T" & CStr(.Id), "T" & CStr(.SuperId), .Name)
                    End If
                End With
            Next
            ' Internal trees are added before outer ones, so at the top level every outer
            ' department follows the internal ones.
            Dim roots() As String = GetRootNode(nodeColl, False)
            If Not roots Is Nothing Then
                Dim root As String
                For Each root In roots
                    showTree(tvTreeView.Nodes, nodeColl, root)
                Next
            End If
            Dim OuterRoots() As String = GetRootNode(nodeColl, True)
            If Not OuterRoots Is Nothing Then
                Dim outerRoot As String
                For Each outerRoot In OuterRoots
                    showTree(tvTreeView.Nodes, nodeColl, outerRoot)
                Next
            End If
        Catch ex As System.Exception
            ' Wraps the original exception as text, so its full ToString ends up in the new
            ' exception's message.
            Throw New System.Exception(ex.ToString)
        Finally
            ' Also runs after the early Exit Sub branches, so the temporary connection is closed
            ' on every path.
            If (CBool(ViewState("Logined"))) = False Then
                DBHelper.CloseConnBeforeLogin(state)
            End If
            depts = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Links one department under its parent key and creates an entry for either key the first time
    ''' it appears. A parent with no row of its own stays without parent or text and holds a
    ''' top-level group. For example, row 5 with SuperId 0 makes "T5" with parent "T0" and gives
    ''' "T0" the children {"T5"}; row 7 with SuperId 5 then adds "T7" to the children of "T5".
    ''' </summary>
    Private Sub BuildData(ByRef oHash As Hashtable, sKey As String, sFKey As String, sText As String)
        Dim isCurrentKeyExist As Boolean = True
        Dim isCurrentFatherKeyExist As Boolean = True
        Dim nodeParent As nodeValue
        Dim nodeChild As nodeValue
        Dim tnode As nodeValue
        If Not oHash.ContainsKey(sKey) Then
            oHash.Add(sKey, tnode)
            isCurrentKeyExist = False
        End If
        If Not oHash.ContainsKey(sFKey) Then
            oHash.Add(sFKey, tnode)
            isCurrentFatherKeyExist = False
        End If
        ' When both keys already exist and the child already has a parent, the row is skipped, so
        ' a repeated row is not added to its parent's children twice.
        If isCurrentKeyExist And isCurrentFatherKeyExist AndAlso Not CType(oHash.Item(sKey), nodeValue).parent Is Nothing Then
            Exit Sub
        End If
        nodeChild = CType(oHash.Item(sKey), nodeValue)
        nodeChild.parent = sFKey
        nodeChild.text = sText
        nodeParent = CType(oHash.Item(sFKey), nodeValue)

        If (nodeParent.children Is Nothing) Then
            ReDim nodeParent.children(0)
        Else
            ReDim Preserve nodeParent.children(UBound(nodeParent.children) + 1)
        End If
        nodeParent.children(UBound(nodeParent.children)) = sKey
        ' nodeValue is a Structure, so the Hashtable holds copies; the edited child and parent
        ' must be written back or the changes are lost.
        oHash.Item(sKey) = nodeChild
        oHash.Item(sFKey) = nodeParent
    End Sub
    ''' <summary>
    ''' Adds the node for oRootKey and then its descendants depth-first, in the order BuildData
    ''' linked them; a key missing from the Hashtable adds nothing.
    ''' </summary>
    Public Sub showTree(nodes As TreeNodeCollection, ByRef oNodes As Hashtable, oRootKey As String)
        If Not oNodes.ContainsKey(oRootKey) Then
            Exit Sub
        End If
        Dim node As TreeNodeEx = New TreeNodeEx
        Dim strNode As String
        Dim nodeValue As nodeValue
        nodeValue = CType(oNodes.Item(oRootKey), nodeValue)
        If Not m_bNoMulti Then
            node.ShowCheckBox = True
        End If
        node.Expanded = True

        node.Text = nodeValue.text
        node.Value = oRootKey
        ' Ids are compared with the T and O letters removed and commas on both sides, so "12" does
        ' not match inside "112". With dept "3,12" and key "T12", the search for ",12," in
        ' ",3,12," succeeds. An internal and an outer department with the same Id both match.
        If ViewState("dept") <> "" Then
            If (InStr("," & ViewState("dept") & ",", "," & oRootKey.Replace("T", "").Replace("O", "") & ",") > 0) Then
                ' In single mode each match overwrites txtDept, so the text of the last matching
                ' node is kept.
                If m_bNoMulti Then
                    node.Selected = True
                    txtDept.Value = node.Text
                Else
                    node.Checked = True
                    pubfunc.f_appItemToList(node.Text, txtDept.Value, ",", True)

                End If

            End If
        End If
        nodes.Add(node)

        If nodeValue.children Is Nothing Then
            Exit Sub
        End If

        For Each strNode In nodeValue.children
            showTree(node.ChildNodes, oNodes, strNode)
        Next
    End Sub
    ''' <summary>
    ''' Returns the child keys of every parentless entry whose prefix fits isOuter, which are the
    ''' top-level departments, or Nothing when none match.
    ''' </summary>
    Private Function GetRootNode(ByRef hash As Hashtable, isOuter As Boolean) As String()
        If hash Is Nothing OrElse hash.Count = 0 Then
            Return Nothing
        End If
        Dim rootKey() As String
        Dim i As Integer = 0
        Dim enm As System.Collections.IEnumerator

        enm = hash.GetEnumerator
        While enm.MoveNext
            With enm.Current
                Dim key As String = .key
                Dim value As nodeValue = CType(.value, nodeValue)
                ' Parentless entries are created only as parent keys in BuildData, so each one has
                ' at least one child here.
                If value.parent = Nothing Then
                    If ((key.StartsWith("T") AndAlso Not isOuter) OrElse
                    (key.StartsWith("O") AndAlso isOuter)) Then
                        ' The array grows by this entry's child count, and i marks the next free
                        ' slot. Two children fill slots 0–1 and set i to 2; three more then fill
                        ' slots 2–4 and set i to 5.
                        ReDim Preserve rootKey(i + value.children.Length - 1)

                        CType(value.children, Array).CopyTo(rootKey, i)
                        i = rootKey.Length

                    End If

                End If


            End With

        End While
        Return rootKey
    End Function
    ''' <summary>
    ''' Holds the data for one key: the parent key (Nothing for top-level holders), the child keys
    ''' in linking order, and the display name.
    ''' </summary>
    Structure nodeValue
        Dim parent As String
        Dim children() As String
        Dim text As String
    End Structure

End Class
End Namespace
