' Shows the report template class hierarchy as a tree and points an embedded frame at the template
' list of the selected class. On first load, BuildTree reads all classes into a hashtable of
' nodeValue entries keyed "T" plus ClassId, which BuildData links by parent key and child key
' arrays. showTree then renders the children of "T0" recursively beneath a fixed root node valued
' "T-1". InitData runs afterwards because it depends on the selected node, which BuildTree
' defaults to the root.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ESWeb10.ESWeb10
Public Class sysTmpSet
    Inherits ESBasePage
    ''' <summary>
    ''' One hashtable entry holds the parent key, the keys of child classes in insertion order, and
    ''' the display text. Being a structure, it is copied on every read from the hashtable, so
    ''' changes must be stored back.
    ''' </summary>
    Public Structure nodeValue
        Dim parent As String
        Dim children() As String
        Dim text As String
    End Structure

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Me.IsPostBack Then
            If Not mRm Is Nothing Then Me.Page.DataBind()
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, Me.mRm.GetString("S00272"), True)
                Exit Sub
            End If
            BuildTree()
            InitData()
        End If
    End Sub

    Private Sub InitData()
        Dim sName As String

        ' The selected node's value, such as "T-1" for the root, is URL-encoded into the frame's
        ' query string.
        If Not tvTreeView.SelectedNode Is Nothing Then
            sName = tvTreeView.SelectedNode.Value
            frmGrd.Attributes.Add("src", "../sys/sysShowTmpList.aspx?n=" & Server.UrlEncode(sName))
        End If

    End Sub

    Private Sub BuildTree()
        Dim oRnm As New ESTmpClassRepo '报表分类设置集合员
        Dim oRms As New ESTmpClasss
        Dim oRsm As ESTmpClass
        Dim oHash As New Hashtable
        Dim sKey() As String
        Dim s As String
        Dim j As Integer
        Dim oNode As TreeNode
        Dim sList As nodeValue

        Try
            oRnm.Connect(thisConn.m_stateForEsCore3, "", "")
            oRms = oRnm.GetAll(0)
            If oRnm.ErrNumber <> 0 Then
                '* 错误处理                
                Call errWindow.errDebug(Me, oRnm.ErrNumber, oRnm.ErrDescription, True)
                Exit Sub
            End If
            For j = 0 To oRms.Count - 1
                oRsm = oRms.Item(j)
                ' Keys are prefixed with T, so a class whose SuperId is 0 hangs under "T0", whose
                ' children become the top level of the tree.
                Call BuildData(oHash, "T" & oRsm.ClassId, "T" & oRsm.SuperId, oRsm.ClassName)
            Next

            oNode = New TreeNodeEx
            oNode.Text = Me.mRm.GetString("S00107")
            oNode.Value = "T-1"
            oNode.ImageUrl = "../images/i03.gif"
            ' The root is inserted at index 0 and has no entry in the hashtable.
            Call tvTreeView.Nodes.AddAt(0, oNode)

            ' If no class has SuperId 0, "T0" is absent and Nothing converts to an empty nodeValue
            ' whose children are Nothing, so only the root appears.
            sList = oHash.Item("T0")
            sKey = sList.children
            If Not sKey Is Nothing Then
                For Each s In sKey
                    Call showTree(tvTreeView.Nodes(0).ChildNodes, oHash, s)
                Next
            End If

            If tvTreeView.Nodes.Count > 0 Then
                If tvTreeView.SelectedNode Is Nothing Then
                    tvTreeView.Nodes(0).Selected = True
                End If
            End If

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
        End Try
    End Sub

    Private Sub BuildData(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        Dim sList As nodeValue
        Dim oList As nodeValue
        Dim bKeyNull As Boolean
        Dim bFKeyNull As Boolean
        Dim i As Integer

        bKeyNull = True
        bFKeyNull = True
        ' bKeyNull and bFKeyNull stay True only when the key already existed. If both existed and
        ' the key already has a parent, the class was registered before, and the repeat is
        ' ignored.
        If oHash.ContainsKey(sKey) = False Then
            oHash.Add(sKey, New nodeValue)
            bKeyNull = False
        End If


        If oHash.ContainsKey(sFKey) = False Then
            oHash.Add(sFKey, New nodeValue)
            bFKeyNull = False
        End If

        If (bKeyNull And bFKeyNull) AndAlso Not CType(oHash.Item(sKey), nodeValue).parent Is Nothing Then
            Exit Sub
        End If

        ' For example, class 5 with SuperId 2 sets the parent of "T5" to "T2" and appends "T5" to
        ' the children of "T2", growing the array by one. A parent first seen only as a SuperId
        ' gets its text when its own row arrives.
        sList = oHash.Item(sKey)
        sList.parent = sFKey
        sList.text = sText
        oList = oHash.Item(sFKey)
        If IsNothing(oList.children) Then
            ReDim oList.children(0)
        Else
            ReDim Preserve oList.children(UBound(oList.children) + 1)
        End If
        i = UBound(oList.children)
        oList.children(i) = sKey
        ' Both entries are written back, since the edits above changed local copies of the
        ' structures.
        oHash.Item(sKey) = sList
        oHash.Item(sFKey) = oList
    End Sub

    Public Sub showTree(ByVal nodes As TreeNodeCollection, ByRef oNodes As Hashtable, ByVal oRootKey As String)
        Dim oChildNode As TreeNodeEx
        Dim sList As nodeValue
        Dim s As String

        If Not oNodes.ContainsKey(oRootKey) Then Exit Sub
        oChildNode = New TreeNodeEx
        sList = oNodes.Item(oRootKey)
        ' Nodes end collapsed, because the later assignment overrides this one.
        oChildNode.Expanded = True
        oChildNode.Text = sList.text
        oChildNode.Value = oRootKey
        oChildNode.ImageUrl = "../images/i03.gif"
        oChildNode.Expanded = False
        ' Wrapping the list and the text in commas forces a whole-item match: with dept "A,B", the
        ' text "B" matches but "AB" does not.
        If Me.ViewState("dept") <> "" Then
            If InStr("," & Me.ViewState("dept") & ",", "," & sList.text & ",") > 0 Then
                oChildNode.Checked = True
            End If
        End If
        Call nodes.Add(oChildNode)
        ' A leaf class ends the recursion; otherwise each child key is rendered beneath this node
        ' in insertion order.
        If sList.children Is Nothing Then Exit Sub
        For Each s In sList.children
            showTree(oChildNode.ChildNodes, oNodes, s)
        Next
    End Sub

End Class
End Namespace
