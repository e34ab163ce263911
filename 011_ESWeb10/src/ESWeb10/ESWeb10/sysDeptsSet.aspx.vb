' Builds a department tree for a settings page and points an embedded frame at a grid for the
' first department. On the first request the page checks for a session connection. BuildTree then
' loads the departments visible to the logged-in administrator, and BuildData links them into a
' hashtable of parent/child records keyed by prefixed ids. GetRootNode picks the top-level keys
' and showTree renders them recursively into the TreeView. InitData must run after BuildTree
' because it reads the first rendered node.
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ADODB
Imports System.Xml
Imports ESCal3


Namespace ESWeb10.ESWeb10
Public Class sysDeptsSet
    Inherits ESBasePage 'System.Web.UI.Page

    Protected WithEvents frmDepts As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents tvTreeView As System.Web.UI.WebControls.TreeView
    Protected WithEvents frmGrd As System.Web.UI.HtmlControls.HtmlGenericControl

    Dim m_oXml As New XmlDocument
    Dim m_oMenuRoot As XmlElement


    Private Enum Enum_grdCol
        col_checked = 0
        col_no = 1
        col_name = 2
        col_isorg = 3
    End Enum


    ''' <summary>
    ''' Only the first request builds the tree; postbacks do not rebuild it here.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (Not IsPostBack) Then


            If Not mRm Is Nothing Then
                Page.DataBind()
            End If

            ' Without a session connection the tree is not built and the frame gets no source.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)

                Exit Sub
            End If

            BuildTree()
            InitData()
        End If

    End Sub



    Private Sub InitData()
        Dim sDeptId As String
        Dim sName As String
        If (tvTreeView.Nodes.Count > 0) Then
            tvTreeView.Nodes(0).Selected = True
            ' Node values carry a one-letter "T" or "O" prefix from BuildTree, and Mid from
            ' position 2 strips it, so "T15" gives "15".
            sDeptId = Mid(tvTreeView.Nodes(0).Value, 2)
            sName = tvTreeView.Nodes(0).Text
            frmGrd.Attributes.Add("src", "../sys/sysShowGrd.aspx?t=dept&rootDeptId=" & sDeptId & "&rootDeptName=" & Server.UrlEncode(sName))
        End If

    End Sub

    ''' <summary>
    ''' Works in two passes: the flat department list goes into a hashtable, then roots are
    ''' rendered, internal ones before outer ones.
    ''' </summary>
    Private Sub BuildTree()
        Dim i As Integer
        Dim oDeptRepo As ESDeptRepo
        Dim oDepts As New ESDepts
        Dim oHash As Hashtable
        Dim oHome As New ESHome
        Dim oDept As ESDept
        Dim sKey As String
        Dim aryRootNodes() As String
        Dim aryRootNodeO() As String
        Dim sRootNodeO As String

        'Call the object's default constructor.
        oDeptRepo = New ESDeptRepo()
        Dim oHomeRepo As New ESHomeRepo()
        oHash = New Hashtable()
        Try
            'List the arguments to pass to the Connect method.
            oDeptRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oHomeRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oHome = CType(oHomeRepo.GetOne(True), ESHome)
            Dim sUserDeptId As String
            ' Full admins pass an empty department id and department admins pass the department
            ' they are in charge of. Any other user leaves the tree empty.
            If thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
                sUserDeptId = ""
            ElseIf thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin Then
                sUserDeptId = thisConn.m_stateForEsCore3.loginInfo.chargeDeptId
            Else
                Exit Sub
            End If

            ' Only the first GetList argument depends on AllowOuter; in both branches a nonzero
            ' error number is reported and stops the build.
            If oHome.AllowOuter Then
                oDepts = oDeptRepo.GetList(-1, sUserDeptId)
                If oDeptRepo.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, oDeptRepo.ErrNumber, oDeptRepo.ErrDescription, True)
                    Exit Sub
                End If
            Else
                oDepts = oDeptRepo.GetList(0, sUserDeptId)
                If oDeptRepo.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, oDeptRepo.ErrNumber, oDeptRepo.ErrDescription, True)
                    Exit Sub
                End If
            End If

            If oDepts.Count = 0 Then
                Exit Sub
            End If

            For i = 0 To oDepts.Count - 1
                oDept = oDepts.Item(i)
                ' The prefix keeps internal and outer ids apart in the shared hashtable, so T5 and
                ' O5 are different nodes; the parent key always takes the child's prefix.
                If oDept.IsOuter Then
                    BuildData(oHash, "O" & oDept.Id, "O" & oDept.SuperId, oDept.Name)
                Else
                    BuildData(oHash, "T" & oDept.Id, "T" & oDept.SuperId, oDept.Name)
                End If

                oDept = Nothing
            Next

            ' Internal roots are added before outer roots, so outer trees appear below internal
            ' ones.
            aryRootNodes = GetRootNode(oHash, False)

            If Not aryRootNodes Is Nothing Then
                For Each sKey In aryRootNodes
                    showTree(tvTreeView.Nodes, oHash, sKey)
                Next
            End If
            aryRootNodeO = GetRootNode(oHash, True)
            If Not aryRootNodeO Is Nothing Then
                For Each sRootNodeO In aryRootNodeO
                    showTree(tvTreeView.Nodes, oHash, sRootNodeO)
                Next
            End If


            Exit Sub

        Catch ex As Exception
            ' Rewraps any failure with its full ToString text, so callers see a plain Exception
            ' rather than the original type.
            Throw (New Exception(ex.ToString))
        Finally

            oDepts = Nothing

            oHome = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Records sKey as a child of sFKey, creating either entry on first sight. A parent that never
    ''' appears as a department keeps a Nothing parent and acts as a root holder for GetRootNode.
    ''' Example: dept 1 under 0 and dept 2 under 1 give T0{children T1}, T1{parent T0, children T2}
    ''' and T2{parent T1}.
    ''' </summary>
    Private Sub BuildData(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        Dim bKey As Boolean
        Dim bFKey As Boolean
        Dim mnKey As nodeValue
        Dim mnFKey As nodeValue
        bKey = True '本节点
        bFKey = True '父节点

        If Not oHash.ContainsKey(sKey) Then
            Dim keyvalue As nodeValue
            oHash.Add(sKey, keyvalue)
            bKey = False
        End If
        If Not oHash.ContainsKey(sFKey) Then
            Dim keyvalue As nodeValue
            oHash.Add(sFKey, keyvalue)
            bFKey = False
        End If
        ' If both keys already existed and the node already has a parent, this is a repeat, so it
        ' is not added to a second child list.
        If bKey And bFKey AndAlso CType(oHash.Item(sKey), nodeValue).parent <> vbNullString Then
            Exit Sub
        End If
        mnKey = CType(oHash.Item(sKey), nodeValue)

        mnKey.parent = sFKey
        mnKey.text = sText
        mnFKey = CType(oHash.Item(sFKey), nodeValue)
        ' The child array grows by one slot per call, keeping insertion order.
        If mnFKey.children Is Nothing Then
            ReDim mnFKey.children(0)
        Else
            ReDim Preserve mnFKey.children(UBound(mnFKey.children) + 1)
        End If

        mnFKey.children(UBound(mnFKey.children)) = sKey

        ' nodeValue is a Structure, so mnKey and mnFKey are copies; writing them back is what
        ' makes the changes stick.
        oHash.Item(sKey) = mnKey
        oHash.Item(sFKey) = mnFKey


    End Sub


    ''' <summary>
    ''' Depth-first: adds the node, then recurses for each child key in stored order. A key missing
    ''' from the hashtable is skipped silently.
    ''' </summary>
    Public Sub showTree(ByVal nodes As TreeNodeCollection, ByRef oNodes As Hashtable, ByVal oRootKey As String)
        Dim tnRoot As TreeNodeEx
        Dim nodeValue As nodeValue
        Dim sKey As String

        If Not oNodes.ContainsKey(oRootKey) Then
            Exit Sub
        End If

        tnRoot = New TreeNodeEx()

        nodeValue = CType(oNodes.Item(oRootKey), nodeValue)

        tnRoot.Expanded = True
        tnRoot.Text = nodeValue.text
        ' The value keeps the prefixed key, which InitData strips.
        tnRoot.Value = oRootKey
        tnRoot.ImageUrl = "../images/dept.jpg"
        nodes.Add(tnRoot)


        If nodeValue.children Is Nothing Then
            Exit Sub
        End If
        For Each sKey In nodeValue.children
            showTree(tnRoot.ChildNodes, oNodes, sKey)

        Next
    End Sub
    ''' <summary>
    ''' parent stays Nothing until the key is seen as a department, and children stays Nothing until
    ''' a child is linked.
    ''' </summary>
    Public Structure nodeValue
        Dim parent As String
        Dim children() As String
        Dim text As String
    End Structure

    ''' <summary>
    ''' Concatenates the children of parentless entries with the requested prefix, returning Nothing
    ''' when none match. Order follows Hashtable enumeration, which is unspecified.
    ''' </summary>
    Private Function GetRootNode(ByRef hash As Hashtable, ByVal isOuter As Boolean) As String()
        Dim nKey As nodeValue
        Dim aryNode() As String
        Dim count As Integer
        count = 0
        If hash Is Nothing OrElse hash.Count = 0 Then
            Return Nothing
        End If
        Dim key As String
        For Each c As Object In hash
            key = c.key
            nKey = CType(c.value, nodeValue)
            '找到根节点
            If nKey.parent = vbNullString Then
                If key.StartsWith("T") AndAlso Not isOuter Then

                ElseIf key.StartsWith("O") AndAlso isOuter Then

                Else
                    Continue For
                End If

                ' A parentless entry was only ever created as a parent in BuildData, so it has at
                ' least one child; the array grows by that many slots.
                ReDim Preserve aryNode(count + nKey.children.Length - 1)
                nKey.children.CopyTo(aryNode, count)
                ' count becomes the next free index, for example 2 after copying two children into
                ' an empty array.
                count = aryNode.Length

            End If

        Next

        Return aryNode
    End Function


End Class

End Namespace
