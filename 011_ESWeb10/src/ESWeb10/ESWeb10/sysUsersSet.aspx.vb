' Fills the department tree on the user-settings page and points a frame at the user grid for the
' first department. On first load it checks that the session holds a connection, then BuildTree
' loads home settings and departments. The list is filtered by the login's admin role. BuildData
' links each department into a Hashtable keyed by "T" or "O" plus its id, holding parent and child
' keys. GetRootNode collects the children of parentless entries, and showTree adds TreeView nodes
' from them recursively. InitData must follow BuildTree, because it selects the first node and
' builds the frame URL from that node's value.
Imports System.Web.UI.WebControls
Namespace ESWeb10.ESWeb10
Public Class sysUsersSet
    Inherits ESBasePage

    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents tvTreeView As Global.System.Web.UI.WebControls.TreeView
    Protected WithEvents frmGrd As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            If Not (mRm Is Nothing) Then
                Me.Page.DataBind()
            End If

            ' Without a session connection, the page reports the error and builds no tree.
            If IsNothing(Session("conn")) Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If

            BuildTree()
            InitData()
        End If
    End Sub
    Private Sub InitData()
        If tvTreeView.Nodes.Count > 0 Then
            tvTreeView.Nodes.Item(0).Selected = True
            Dim rootDeptId, rootDeptName As String
            ' Mid from position 2 drops the one-letter prefix, so a value of "T12" gives "12".
            rootDeptId = Mid(tvTreeView.Nodes.Item(0).Value, 2)
            rootDeptName = tvTreeView.Nodes.Item(0).Text
            ' Only the name is URL-encoded; the id is appended as it stands.
            frmGrd.Attributes.Add("src", "../sys/sysShowGrd.aspx?t=user&rootDeptId=" + rootDeptId + "&rootDeptName=" + Server.UrlEncode(rootDeptName))
        End If
    End Sub
    ''' <summary>
    ''' Builds the tree only for administrators and department administrators; for any other login
    ''' it returns with an empty tree.
    ''' </summary>
    Private Sub BuildTree()
        Dim o As ESDepts
        o = New ESDepts
        Dim childHash As Hashtable
        Dim rtObj As ESHome
        rtObj = New ESHome
        Dim rep As ESDeptRepo
        rep = New ESDeptRepo
        Dim rtRep As ESHomeRepo
        rtRep = New ESHomeRepo
        Dim i As Int32
        childHash = New Hashtable
        Try
            rep.Connect(thisConn.m_stateForEsCore3, "", "")
            rtRep.Connect(thisConn.m_stateForEsCore3, "", "")
            rtObj = rtRep.GetOne(True)
            Dim condition As String
            ' An empty condition is passed for administrators. A department administrator passes
            ' the department they are in charge of.
            If thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
                condition = ""
            ElseIf thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin Then
                condition = thisConn.m_stateForEsCore3.loginInfo.chargeDeptId
            Else
                Exit Sub
            End If
            ' The first GetList argument is -1 when the home settings allow outer departments and
            ' 0 otherwise; both branches report a repository error and stop.
            If rtObj.AllowOuter Then
                o = rep.GetList(-1, condition)
                If rep.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, rep.ErrNumber, rep.ErrDescription, True)
                    Exit Sub
                End If
            Else
                o = rep.GetList(0, condition)
                If rep.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, rep.ErrNumber, rep.ErrDescription, True)
                    Exit Sub
                End If
            End If
            If o.Count = 0 Then Exit Sub
            For i = 0 To o.Count - 1
                ' The "O" or "T" prefix keeps outer and internal ids apart in one Hashtable. The
                ' parent key takes the child's prefix, so the same number can appear under both
                ' prefixes.
                If o.Item(i).IsOuter Then
                    Call BuildData(childHash, "O" & o.Item(i).Id.ToString, "O" & o.Item(i).SuperId.ToString, o.Item(i).Name)
                Else
                    Call BuildData(childHash, "T" & o.Item(i).Id.ToString, "T" & o.Item(i).SuperId.ToString, o.Item(i).Name)
                End If
            Next
            Dim sRoot() As String
            ' Internal roots are added first and outer roots second, so outer trees appear after
            ' internal ones in the control.
            sRoot = GetRootNode(childHash, False)
            Dim sNode As String
            If sRoot IsNot Nothing Then
                For Each sNode In sRoot
                    Call showTree(tvTreeView.Nodes, childHash, sNode)
                Next
            End If
            Dim loutNode() As String
            loutNode = GetRootNode(childHash, True)
            Dim lnoutNode As String
            If loutNode IsNot Nothing Then
                For Each lnoutNode In loutNode
                    Call showTree(tvTreeView.Nodes, childHash, lnoutNode)
                Next
            End If
        Catch ex As Exception
            ' Rethrows as a plain Exception whose message is the original's full text, so callers
            ' see the original type and stack trace only as text.
            Throw (New Exception(ex.ToString))
        Finally
            o = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' One tree entry: parent key, child keys and display text. Being a structure, a value read
    ''' from the Hashtable is a copy and must be written back after changes.
    ''' </summary>
    Public Structure nodeValue
        Dim parent As String
        Dim children() As String
        Dim text As String
    End Structure
    '生成树节点的hash表的每一个节点的相对（hash）关系
    Private Sub BuildData(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        Dim s1, s2 As Boolean
        Dim sv, nv As nodeValue
        s1 = True
        s2 = True
        Dim o As nodeValue
        ' A key seen for the first time gets an empty entry, whether it arrives as a child or as a
        ' parent placeholder.
        If Not oHash.ContainsKey(sKey) Then
            oHash.Add(sKey, o)
            s1 = False
        End If
        If Not oHash.ContainsKey(sFKey) Then
            oHash.Add(sFKey, o)
            s2 = False
        End If
        ' If both keys already existed and the child already has a parent, nothing is changed;
        ' this stops a repeated pair from adding the child twice.
        If s1 And s2 AndAlso CType(oHash.Item(sKey), nodeValue).parent IsNot Nothing Then Exit Sub
        nv = CType(oHash.Item(sKey), nodeValue)
        nv.parent = sFKey
        nv.text = sText
        sv = CType(oHash.Item(sFKey), nodeValue)
        If sv.children Is Nothing Then
            ' ReDim to 0 makes a one-element array; otherwise the array grows by one and keeps its
            ' contents.
            ReDim sv.children(0)
        Else
            ReDim Preserve sv.children(UBound(sv.children) + 1)
        End If
        sv.children(UBound(sv.children)) = sKey
        ' Both modified copies are stored back; without this the Hashtable would keep the old
        ' values.
        oHash.Item(sKey) = nv
        oHash.Item(sFKey) = sv
    End Sub
    '将树节点生成节点
    Public Sub showTree(ByVal nodes As TreeNodeCollection, ByRef oNodes As Hashtable, ByVal oRootKey As String)
        Dim sKey As String
        If Not oNodes.ContainsKey(oRootKey) Then Exit Sub
        Dim oNode As TreeNodeEx
        oNode = New TreeNodeEx
        Dim nv As nodeValue
        nv = CType(oNodes.Item(oRootKey), nodeValue)

        oNode.Expanded = True
        oNode.Text = nv.text
        oNode.Value = oRootKey
        oNode.ImageUrl = "../images/i03.gif"
        If Me.ViewState("dept") <> "" Then
            Dim checkPos As Integer
            ' ViewState("dept") is a comma-separated id list. Both sides are wrapped in commas so
            ' that whole items match. For example, "3,12" and key "T12" search for ",12," in
            ' ",3,12," and find it, while key "T1" does not match.
            checkPos = InStr("," & Me.ViewState("dept") & ",", "," & oRootKey.Replace("T", "").Replace("O", "") & ",")
            If checkPos > 0 Then
                oNode.Checked = True
            End If
        End If
        nodes.Add(oNode)
        ' A leaf returns after its node is added.
        If nv.children Is Nothing Then Exit Sub
        For Each sKey In nv.children
            Call showTree(oNode.ChildNodes, oNodes, sKey)
        Next
    End Sub
    ''' <summary>
    ''' Returns the children of every parentless entry whose key prefix matches isOuter, joined into
    ''' one array. It returns Nothing when the table is empty or nothing matches. Hashtable order is
    ''' not fixed, so the order of roots is not guaranteed.
    ''' </summary>
    Private Function GetRootNode(ByRef hash As Hashtable, ByVal isOuter As Boolean) As String()
        Dim s() As String
        If hash Is Nothing OrElse hash.Count = 0 Then
            GetRootNode = Nothing
            Exit Function
        End If
        Dim len As Integer
        len = 0
        '以下是循环查找根节点，一个树控件中可能会有多个根节点
        Dim oKey As String
        Dim oNode As nodeValue
        Dim myNode As Object
        For Each myNode In hash
            oKey = CStr(myNode.key)
            oNode = CType(myNode.value, nodeValue)
            ' A parentless entry is a placeholder created only as a parent, and it therefore has
            ' at least one child.
            If oNode.parent = Nothing Then
                If oKey.StartsWith("T") And isOuter = False Then
                ElseIf oKey.StartsWith("O") And isOuter Then
                Else : Continue For
                End If
                ' Grows the array by the child count and copies after the existing items. With len
                ' 2 and three children, s becomes s(4), the copy starts at index 2 and len becomes
                ' 5.
                ReDim Preserve s(len + oNode.children.Length - 1)
                oNode.children.CopyTo(s, len)
                len = s.Length
            End If
        Next
        GetRootNode = s
    End Function

End Class
End Namespace
