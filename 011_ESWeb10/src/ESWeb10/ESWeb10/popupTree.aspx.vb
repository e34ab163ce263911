' Shows a tree picker in a popup and preselects the nodes that match the incoming value. On the
' first request Page_Load reads the book, cell and tree parameters from the query string and lets
' EsPopTree load the tree and its settings. It stores the multi-select and leaf-only flags in
' ViewState for postbacks, emits a startup call to the client initTree, then calls showTree.
' showTree builds a key table from the tree's flat rows, and AddTreeNode turns each row into a
' TreeNode, building parents before their children and expanding the ancestors of preselected
' nodes through ExpandParentAll.
Imports ESBasic
Imports System.Text
Imports System.Web.UI.WebControls
Imports ESCal.Define
Imports GardaLia.GardaLia.inc

Namespace ESWeb10.ESWeb10
Public Class popupTree
    Inherits ESBasePage

    Private thisBookData As BookData
    Private thisBook As BookProp '20061128
    Private mhBookDatas As System.Collections.Hashtable
    Private moArrv As System.Collections.ArrayList
    Private msValue As String
    Private msRtfId As String = ""
    Private msParas As String = ""
    Private msTaskName As String = "" '2009.07.07 为测试树公式增加
    ''' <summary>
    ''' Set to 1 when node keys, rather than node text, are matched against the incoming value and
    ''' shown as tooltips; Page_Load sets it from the tree's style and return type.
    ''' </summary>
    Dim m_iRetKeyOrVal As Integer = 0
    Private m_bIsMultiSel As Boolean = False, m_bIsLeafOnly As Boolean = True
    ''' <summary>
    ''' ViewState keys under which the two flags survive postbacks, because the tree settings are
    ''' only read on the first request.
    ''' </summary>
    Private Const kIsMultiSel As String = "IsMultiSel", kIsLeafOnly As String = "IsLeafOnly" ' 用于搜索时保存查询条件
    Private m_bIncludeDescendant As Boolean
    Private m_sSplitChar As String
    ''' <summary>
    ''' Holds the keys of nodes whose parent chain AddTreeNode is building; a parent found here is
    ''' treated as a root, which breaks cycles.
    ''' </summary>
    Private m_hBuilding As New Hashtable

#Region " Web 窗体设计器生成的代码 "

    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        mhBookDatas = DirectCast(Session("bookDatas"), System.Collections.Hashtable)
        btnOK.Value = mRm.GetString("S00098")
    End Sub

#End Region
    Dim r As Long, c As Long

    Dim isAddReport As Boolean = True
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not mRm Is Nothing Then
            Page.DataBind()
        End If
        If Session("conn") Is Nothing Then
            btnOK.Disabled = True
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        Try
            ' On postback only the two flags are restored; the tree itself is not rebuilt here.
            If IsPostBack Then
                m_bIsMultiSel = CType(ViewState(kIsMultiSel), Boolean)
                m_bIsLeafOnly = CType(ViewState(kIsLeafOnly), Boolean)
            Else
                ViewState("thisBookKey") = Request.QueryString("k")
                ' With no book key there is no book data, so case data is skipped and only RtId is
                ' taken from the rtId query value.
                If ViewState("thisBookKey") = "" Then
                    isAddReport = False
                    thisBook.RtId = Request.QueryString("rtId")
                Else
                    Me.thisBookData = mhBookDatas.Item(ViewState("thisBookKey"))
                    thisBook = thisBookData.thisBook
                End If
                If isAddReport Then
                    Try
                        moArrv = joinClnArrvToSession(Request.QueryString("data"), Page, ViewState("thisBookKey"), True)
                    Catch ex As Exception

                    End Try
                End If


                Dim strTreeName As String = Request.QueryString("treeName")
                Me.msValue = Request.QueryString("value")
                Me.msParas = Request.QueryString("paras")
                TextBox1.Text = msValue '2005.08.30
                txtOldValue.Value = msValue
                Me.msRtfId = Request.QueryString("id")
                r = CLng(Request.QueryString("r"))
                c = CLng(Request.QueryString("c"))


                Dim popTree As EsPopTree = New EsPopTree(thisConn, IsAddReport, thisBook)
                If IsAddReport Then
                    popTree.SetTpXml(thisBookData.TpXml)
                    popTree.InitForCase(moArrv, r, c, msParas)
                End If
                If Not popTree.Init(strTreeName, msRtfId) Then
                    errWindow.errDebug(Me, popTree.m_err.ErrNumber, popTree.m_err.ErrDescription, True)
                    doCancel()
                    Exit Sub
                End If
                ' Keys are returned only for styles 1 and 2 with return type 1; every other
                ' combination uses node text.
                If (popTree.Style = 1 Or popTree.Style = 2) And popTree.RetType = 1 Then
                    m_iRetKeyOrVal = 1
                Else
                    m_iRetKeyOrVal = 0
                End If

                Dim stdTree As ESStdTree = popTree.Tree
                Dim nEnable As Integer
                ' The text box stays editable for field id 0; for other ids the field's StdMia
                ' setting decides.
                If msRtfId = 0 Then
                    nEnable = 1
                Else
                    nEnable = IIf(popTree.FldStd.StdMia, 1, 0)
                End If
                m_bIsMultiSel = popTree.IsMultiSelect
                m_bIncludeDescendant = popTree.CheckDescendant
                m_bIsLeafOnly = stdTree.LeafOnly
                m_sSplitChar = stdTree.SplitChar
                ViewState(kIsMultiSel) = m_bIsMultiSel
                ViewState(kIsLeafOnly) = m_bIsLeafOnly
                TextBox1.ReadOnly = (nEnable = 0)

                ' initTree takes its arguments by position, so their order must match the client
                ' function. Booleans are lowercased into script literals, and the two strings are
                ' script-encoded inside single quotes.
                Dim sTmp As String = ""
                sTmp = "<script type='text/javascript' language='javascript'>"
                sTmp = sTmp & " initTree(" & m_bIsLeafOnly.ToString.ToLower & "," & m_bIsMultiSel.ToString.ToLower
                sTmp = sTmp & "," & popTree.FillStyle.ToString
                sTmp = sTmp & "," & popTree.IsSeparateFill
                sTmp = sTmp & "," & popTree.MaxSelNum.ToString
                sTmp = sTmp & ",'" & System.Web.HttpUtility.JavaScriptStringEncode(msRtfId.ToString) & "'"
                sTmp = sTmp & "," & m_iRetKeyOrVal.ToString '2006.01.02
                sTmp = sTmp & "," & m_bIncludeDescendant.ToString.ToLower '2007.02.08
                sTmp = sTmp & ",'" & System.Web.HttpUtility.JavaScriptStringEncode(m_sSplitChar) & "'"
                sTmp = sTmp & ");"
                sTmp = sTmp & "</script>"
                ClientScript.RegisterStartupScript(Me.GetType(), "initScript", sTmp)

                ' A negative node count means the tree has nothing to show, so the value is
                ' cleared and OK is disabled.
                If popTree.NodeCount < 0 Then
                    TextBox1.Text = ""
                    btnOK.Disabled = True
                    Exit Sub
                End If

                showTree(popTree)
            End If
            ' These click handlers are attached on every request, outside the first-load branch.
            tvTreeView.Attributes.Add("onclick", "javascript:nodeClicked(event);")
            tvTreeView.Attributes.Add("ondblclick", "javascript:nodeDblClicked(event);")
        Catch ex As System.Runtime.InteropServices.COMException
            errWindow.errDebug(Me, ex.ErrorCode, ex.TargetSite.DeclaringType.FullName & "." & ex.TargetSite.Name & ": " & ex.Message, True)
            doCancel()
        Catch ex As Exception
            errWindow.errDebug(Me, -172, ex.Message, True)
            doCancel()
        End Try
    End Sub

    ''' <summary>
    ''' One flat tree row: k is its key, v its display text, fk its parent's key.
    ''' </summary>
    Structure NodeV
        Dim k, v, fk As String
    End Structure

    Private Sub showTree(ByVal popTree As EsPopTree)
        Dim localData As Object
        Dim fk, k, v As String
        Dim nodeCount As Integer
        ' GetLocalData fills a 2-D array whose first index picks key, text or parent key and whose
        ' second picks the row; both loops run from 0 to nodeCount inclusive, so nodeCount acts as
        ' the last row index.
        nodeCount = popTree.GetLocalData(localData)
        If nodeCount < 0 Then
            Exit Sub
        End If

        '第一遍, 生成Nodes, 用k作Key
        Dim nodes As New Hashtable, i As Integer
        For i = 0 To nodeCount
            k = Convert.ToString(localData(0, i))
            v = Convert.ToString(localData(1, i))
            fk = Convert.ToString(localData(2, i))
            If k Is Nothing Or IsDBNull(k) Then
                k = ""
            End If
            If v Is Nothing Or IsDBNull(v) Then
                v = ""
            End If
            If fk Is Nothing Or IsDBNull(fk) Then
                fk = ""
            End If

            ' A row whose key equals its parent key is dropped, which keeps AddTreeNode from
            ' recursing into itself; for duplicate keys the first row wins.
            If k = fk Then
                Continue For
            End If
            If Not nodes.ContainsKey(k) Then
                Dim oNodeV As NodeV
                oNodeV.k = k.ToString
                oNodeV.v = v.ToString
                oNodeV.fk = fk.ToString
                nodes.Add(oNodeV.k, oNodeV)
            End If
        Next

        '第二遍, 生成tvTreeView.Nodes(), 用k作Key
        Dim treeNodes As New Hashtable, oNodeV1 As NodeV
        ' Rows are visited in source order, but AddTreeNode builds any missing parent first, so a
        ' child can come before its parent in the data.
        For i = 0 To nodeCount
            k = Convert.ToString(localData(0, i))
            If k Is Nothing Or IsDBNull(k) Then
                k = ""
            End If
            k = k.ToString
            oNodeV1 = nodes(k)
            If Not nodes(k) Is Nothing Then
                AddTreeNode(oNodeV1, nodes, treeNodes)
            End If
        Next
    End Sub

    Private Function AddTreeNode(ByRef oNodeV As NodeV, ByRef hNodes As Hashtable, ByRef hTreeNodes As Hashtable) As TreeNode
        ' A node already built as the parent of an earlier row is skipped here.
        If hTreeNodes.ContainsKey(oNodeV.k) Then
            Return Nothing
        End If
        Dim bSelected As Boolean, fk As String = oNodeV.fk
        Dim treeNodes As TreeNodeCollection, parentNode As TreeNode
        ' A row becomes a root when it has no parent or its parent is still being built higher up
        ' the recursion. If A's parent is B and B's parent is A, building A marks A, then B finds
        ' A in m_hBuilding and becomes the root, and A is placed under B.
        If fk.Length = 0 OrElse m_hBuilding.ContainsKey(fk) Then
            treeNodes = tvTreeView.Nodes
        Else
            If hTreeNodes.ContainsKey(oNodeV.fk) Then
                parentNode = CType(hTreeNodes(oNodeV.fk), TreeNode)
            Else
                ' A parent key with no row of its own gets a synthetic root node whose text is the
                ' key itself.
                If Not hNodes.ContainsKey(fk) Then
                    Dim oNodeV1 As New NodeV
                    oNodeV1.k = fk.ToString
                    oNodeV1.v = fk.ToString
                    oNodeV1.fk = ""
                    hNodes.Add(oNodeV1.k, oNodeV1)
                End If
                m_hBuilding(oNodeV.k) = True
                parentNode = AddTreeNode(hNodes(oNodeV.fk), hNodes, hTreeNodes)
                m_hBuilding.Remove(oNodeV.k)
            End If
            ' A Target of "leaf" marks a node with no children yet. When the node gets its first
            ' child it becomes "nonleaf"; in leaf-only mode it can then only be expanded, and with
            ' multi-select it also loses its checkbox.
            If parentNode.Target = "leaf" Then
                parentNode.Target = "nonleaf"
                parentNode.SelectAction = IIf(m_bIsLeafOnly, TreeNodeSelectAction.Expand, TreeNodeSelectAction.SelectExpand)
                If m_bIsMultiSel AndAlso m_bIsLeafOnly Then
                    parentNode.ShowCheckBox = False
                End If
            End If
            treeNodes = parentNode.ChildNodes
        End If
        ' Carriage returns and line feeds are removed so the text fits on one line; this cleaned
        ' text is what gets matched when keys are not returned.
        Dim v1 As String = oNodeV.v.Trim.Replace(vbCr, "").Replace(vbLf, "")
        Dim node As New TreeNode
        If m_iRetKeyOrVal = 1 Then
            bSelected = pubfunc.f_itemExists(oNodeV.k, msValue, m_sSplitChar)
        Else
            bSelected = pubfunc.f_itemExists(v1, msValue, m_sSplitChar)
        End If
        With node
            .Text = v1
            .Value = oNodeV.k
            If m_iRetKeyOrVal = 1 Then '2006.01.02
                .ToolTip = oNodeV.k.ToString
            End If
            If m_bIsMultiSel Then
                '设置checkbox的处理
                .ShowCheckBox = True
                If bSelected Then
                    .Checked = True
                End If
            End If
            .Expanded = False
            If bSelected Then
                .Selected = True
                ' Ancestors built so far are expanded so that the selected node is visible when
                ' the tree opens.
                ExpandParentAll(oNodeV.fk, hNodes, hTreeNodes)
            End If
            .SelectAction = TreeNodeSelectAction.Select
            '默认都是叶子节点
            .Target = "leaf"
        End With
        treeNodes.Add(node)
        Dim key As String
        key = oNodeV.k.ToString
        ' Registering the key lets later children find this node as their parent and lets the
        ' check at the top skip it.
        hTreeNodes.Add(key, node)
        Return node
    End Function

    Sub ExpandParentAll(ByVal fk As String, ByRef hNodes As Hashtable, ByRef hTreeNodes As Hashtable)
        ' Walks up the parent keys, expanding each built ancestor, and stops at the first unbuilt
        ' or already expanded one, because that one's ancestors were handled by an earlier call.
        While Not String.IsNullOrEmpty(fk)
            If Not hTreeNodes.ContainsKey(fk) OrElse CType(hTreeNodes(fk), TreeNode).Expanded = True Then
                Exit While
            End If
            hTreeNodes(fk).Expanded = True
            fk = CStr(hNodes(fk).fk)
        End While
    End Sub
    ''' <summary>
    ''' Asks the client page to run its doCancel function; Page_Load calls this after load errors.
    ''' </summary>
    Public Sub doCancel()
        errWindow.innerScript(Me, "doCancel();", "JavaScript", "doCancel", False, 1)
    End Sub

End Class
End Namespace
