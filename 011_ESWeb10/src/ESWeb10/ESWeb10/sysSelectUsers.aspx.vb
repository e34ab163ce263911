' Lets the user pick users from a department tree and a grid of checkboxes. On the first request
' InitData copies query-string options into hidden fields and ViewState. On every request
' BuildTree then rebuilds the department tree and showData fills the grid with users from the
' department that GetListDeptId picks. GetListDeptId checks that department against the tree
' nodes, so BuildTree must run before showData. Page_PreRender finally sets each row's checkbox
' from the hidden id lists.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Namespace ESWeb10.ESWeb10
Public Class sysSelectUsers
    Inherits ESBasePage
    Dim thisstyle As inc.styleInfo
    Dim keyStyle As inc.esKeyNameForGet

    ''' <summary>
    ''' Grid cell indexes; only col_checked and col_id are used, in Page_PreRender.
    ''' </summary>
    Private Enum Enum_tableCol
        col_checked = 0
        col_id = 1
        col_deptName = 2
        col_name = 3
        col_login = 4
    End Enum

    ''' <summary>
    ''' One hashtable entry per department key, holding its parent key, its child keys in the order
    ''' they were added and its display text; as a Structure it is copied on read, so BuildData must
    ''' write changed copies back.
    ''' </summary>
    Public Structure nodeValue
        Public parent As String
        Public children() As String
        Public text As String
    End Structure

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a connection in the session the page reports an error and builds nothing.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, Convert.ToString(3859), mRm.GetString("S00272"), True)
            Exit Sub
        End If

        If Not mRm Is Nothing Then
            Me.Page.DataBind()
        End If

		If Not IsPostBack Then
            ' ViewState("b") is True only on the first request; showData builds the
            ' preselected-user string in hidInfo only when it is True.
            ViewState("b") = True
            Call InitData()
            Call BuildTree()
            Call showData()
        Else
            ViewState("b") = False
            ' The tree is rebuilt on every request, and BuildTree clears the nodes first, because
            ' showData uses the tree to validate hidrootDeptId.
            Call BuildTree()
            Call showData()
        End If
    End Sub

	Private Sub InitData()
		If Not Request.QueryString("Ids") Is Nothing Then
			hidIds.Value = Request.QueryString("Ids")
		Else
			hidIds.Value = ""
		End If
		If Not Request.QueryString("Names") Is Nothing Then
			hidNames.Value = Server.UrlDecode(Request.QueryString("Names"))
		Else
			hidNames.Value = ""
		End If
		If Not Request.QueryString("DNames") Is Nothing Then
			hidDNames.Value = Server.UrlDecode(Request.QueryString("DNames"))
		Else
			hidDNames.Value = ""
		End If
		If Not Request.QueryString("Logins") Is Nothing Then
			hidLogin.Value = Server.UrlDecode(Request.QueryString("Logins"))
		Else
			hidLogin.Value = ""
		End If
		If Not Request.QueryString("builtInIds") Is Nothing Then
			hidbuiltInIds.Value = Request.QueryString("builtInIds")
		Else
			hidbuiltInIds.Value = ""
		End If
		If Not Request.QueryString("SameRolesUid") Is Nothing Then
			ViewState("SameRolesUid") = Request.QueryString("SameRolesUid")
		Else
			ViewState("SameRolesUid") = ""
		End If
		If Not Request.QueryString("isShowChecked") Is Nothing Then
			' Only the exact value "1" gives True; any other value gives False.
			ViewState("isShowChecked") = IIf(Request.QueryString("isShowChecked") = "1", True, False)
		Else
			ViewState("isShowChecked") = False
		End If
		If Not Request.QueryString("isAllowOuter") Is Nothing Then
			ViewState("isAllowOuter") = IIf(Request.QueryString("isAllowOuter") = "1", True, False)
		Else
			ViewState("isAllowOuter") = False
		End If

		If Not Request.QueryString("rootDeptId") Is Nothing Then
			hidrootDeptId.Value = Request.QueryString("rootDeptId")
			ViewState("rootDeptId") = Request.QueryString("rootDeptId")
		Else
			hidrootDeptId.Value = ""
			ViewState("rootDeptId") = ""
		End If
        ' A department admin who is not a full admin is always limited to their own charge
        ' department, overriding any rootDeptId in the query string.
        If thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin And Not thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
            ViewState("rootDeptId") = thisConn.m_stateForEsCore3.loginInfo.chargeDeptId
            hidrootDeptId.Value = thisConn.m_stateForEsCore3.loginInfo.chargeDeptId
        End If

	End Sub

#Region "ShowData"

	Private Sub showData()

		Dim oUsers As New ESUsers
		Dim row As DataRow
		Dim strSql As String = ""
		Dim i As Integer

		Dim oESUsers As New ESUserRepo
		oESUsers.Connect(thisConn.m_stateForEsCore3, "", "")

		Dim oTable As New DataTable
        Try
            txtNames.Text = hidNames.Value

            ' When SameRolesUid is set, the UserId values from GetUserLists are gathered into
            ' strSql through f_appItemToList and then wrapped in commas. The ",id," lookup then
            ' matches whole ids only: in ",3,12," a search for ",1," fails.
            If ViewState("SameRolesUid") <> "" Then
                Dim oRs As CLDBCommon.IESRecordset
                oRs = oESUsers.GetUserLists(ViewState("SameRolesUid"), ViewState("rootDeptId").ToString, ViewState("SameRolesUid"))
                For i = 0 To oRs.rowCount - 1
                    f_appItemToList(oRs.fields("UserId"), strSql, ",", True)
                    oRs.MoveNext()
                Next
                strSql = "," + strSql + ","
            End If


            oUsers = oESUsers.GetList("", 0, -1, GetListDeptId(), True, "", False, 0, False)
            If oESUsers.ErrNumber <> 0 Then
                errWindow.errDebug(Me, oESUsers.ErrNumber, oESUsers.ErrDescription, True)
                Exit Sub
            End If

            ' Together with the checkbox column in front, grid cells 1 and 5 hold id and deptID,
            ' which grid_itemDataBound hides.
            With oTable
                .Columns.Add(New DataColumn("id", GetType(System.String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00017"), GetType(System.String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00630"), GetType(System.String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00662"), GetType(System.String)))
                .Columns.Add(New DataColumn("deptID", GetType(System.String)))
            End With

            'ShowData时,给oInfo赋值,
            Dim oInfo As String = hidInfo.Value	'数据生成后行值
            Dim uInfo As String					'单行数据
            Dim uIds As String = hidIds.Value
            For i = 0 To oUsers.Count - 1
                Dim obj As ESUser = oUsers.Item(i)

                ' Without SameRolesUid every listed user is shown; otherwise only users in strSql,
                ' leaving out the SameRolesUid user itself.
                If ViewState("SameRolesUid") = "" Or (ViewState("SameRolesUid") <> "" And InStr(strSql, "," & obj.Id & ",") > 0 And ViewState("SameRolesUid") <> obj.Id.ToString()) Then

                    row = oTable.NewRow
                    row(0) = obj.Id
                    row(1) = obj.Name
                    row(2) = obj.Login
                    row(3) = obj.DeptName
                    row(4) = obj.DeptId
                    oTable.Rows.Add(row)

                    If ViewState("b") = True Then
                        ' Record format is Id|Name|DeptName|Login|DeptId, for example
                        ' "7|name|dept|login|3", and records are joined with commas.
                        uInfo = obj.Id & "|" & obj.Name & "|" & obj.DeptName & "|" & obj.Login & "|" & obj.DeptId
                        'uIds选择的行Id
                        If InStr("," & uIds & ",", "," & obj.Id & ",") > 0 Then
                            If oInfo = "" Then
                                oInfo = uInfo
                            Else
                                ' The leading comma lets the first record match too, so a user
                                ' whose ",7|" already starts a record is not appended twice.
                                If InStr("," & oInfo, "," & obj.Id & "|") = 0 Then
                                    oInfo = oInfo & "," & uInfo
                                End If
                            End If
                        End If
                    End If
                End If
                obj = Nothing
            Next i

            Dim dv As DataView
            dv = New DataView(oTable)

            ' hidInfo is only overwritten on the first request, so on postbacks it keeps the value
            ' posted back.
            If ViewState("b") = True Then
                hidInfo.Value = oInfo
            End If

            setGrd(dv)
        Catch ex As Exception
            ' Rethrows with the full text of the original exception but as a plain Exception.
            Throw New Exception(ex.ToString)
        Finally
            oUsers = Nothing
        End Try

    End Sub


	''' <summary>
	''' Uses the department in hidrootDeptId only if it matches a node in the tree just built;
	''' otherwise it falls back to the root. With root "5", a hidden value "9" found as node "T9"
	''' gives "9", while "99" not in the tree gives "5".
	''' </summary>
	Private Function GetListDeptId() As String
		Dim rootDeptId As String = ViewState("rootDeptId").ToString
		Dim deptId As String = hidrootDeptId.Value
		If String.IsNullOrEmpty(deptId) OrElse deptId = rootDeptId Then Return rootDeptId
		If ContainsDept(tvTreeView.Nodes, deptId) Then Return deptId
		Return rootDeptId
	End Function

	Private Function ContainsDept(ByVal nodes As System.Web.UI.WebControls.TreeNodeCollection, ByVal deptId As String) As Boolean
		For Each node As TreeNode In nodes
			' Node values are a prefix letter plus the id, so Substring(1) strips "T" or "O" and
			' either kind of node can match.
			If node.Value IsNot Nothing AndAlso node.Value.Length > 1 AndAlso node.Value.Substring(1) = deptId Then Return True
			If ContainsDept(node.ChildNodes, deptId) Then Return True
		Next
		Return False
	End Function

	Private Sub setGrd(ByVal dv As DataView)
		With grd
			.Width = Unit.Parse("98%")
			.CellPadding = 0
			.CellSpacing = 0
			.HeaderStyle.BackColor = System.Drawing.Color.FromName("#c9d7e4")
			.HeaderStyle.Height = Unit.Parse("24px")
			.DataSource = dv
			' The handler is attached before DataBind, so it runs for the header row too and hides
			' those columns' headers as well.
			AddHandler .ItemDataBound, New DataGridItemEventHandler(AddressOf grid_itemDataBound)
			.Attributes.Add("onclick", "GetSelectUsers()")
			.DataBind()
		End With
	End Sub

	''' <summary>
	''' Cells 1 and 5 hold the id and deptID columns.
	''' </summary>
	Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
		'隐藏编号,部门编码
		e.Item.Cells(1).Style.Add("display", "none")
		e.Item.Cells(5).Style.Add("display", "none")
	End Sub


#End Region
   
#Region "Build Tree"

    Private Sub BuildTree()
        '取得所有部门
        Dim i As Integer
        Dim oESDepts As New ESDepts
        Dim hashUnit As New Hashtable
        Try
            Dim oESDeptRepo As New ESDeptRepo
			oESDeptRepo.Connect(thisConn.m_stateForEsCore3, "", "")
			oESDepts = oESDeptRepo.GetList(-1, Me.ViewState("rootDeptId").ToString)
			If oESDeptRepo.ErrNumber <> 0 Then
				errWindow.errDebug(Me, oESDeptRepo.ErrNumber, oESDeptRepo.ErrDescription, True)
				Exit Sub
			End If

            ' The first GetList argument is -1 when outer departments are allowed and 0 otherwise.
            If ViewState("isAllowOuter") Then
                oESDepts = oESDeptRepo.GetList(-1, ViewState("rootDeptId"))
                If oESDeptRepo.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, oESDeptRepo.ErrNumber, oESDeptRepo.ErrDescription, True)
                    Exit Sub
                End If
            Else
                oESDepts = oESDeptRepo.GetList(0, ViewState("rootDeptId"))
                If oESDeptRepo.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, oESDeptRepo.ErrNumber, oESDeptRepo.ErrDescription, True)
                End If
            End If


            If oESDepts.Count = 0 Then Exit Sub

            For i = 0 To oESDepts.Count - 1
                Dim obj As ESDept = oESDepts.Item(i)
				' The "O"/"T" prefix keeps an outer and an inner department with the same numeric
				' id apart, and lets GetRootNode separate the two groups.
				If obj.IsOuter Then
					BuildData(hashUnit, "O" & obj.Id, "O" & obj.SuperId, obj.Name)
                Else
                    BuildData(hashUnit, "T" & obj.Id, "T" & obj.SuperId, obj.Name)
                End If
                obj = Nothing
            Next i

            Me.tvTreeView.Nodes.Clear()
            ' Inner roots are added first, so outer trees always follow them. Root order within
            ' each group follows Hashtable enumeration, which is not defined.
            Dim roots() As String = GetRootNode(hashUnit, False)
            If Not roots Is Nothing Then
                For Each tstr As String In roots
                    Call showTree(Me.tvTreeView.Nodes, hashUnit, tstr)
                Next
            End If
            Dim outerRoots() As String = GetRootNode(hashUnit, True)
            If Not outerRoots Is Nothing Then
                For Each ostr As String In outerRoots
                    Call showTree(Me.tvTreeView.Nodes, hashUnit, ostr)
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            oESDepts = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Links sKey as a child of sFKey and creates an empty entry for either key if it is missing,
    ''' so children may arrive before their parents. If both keys already existed and the child
    ''' already has a parent, nothing changes, so a child is never listed twice. A parent that is
    ''' never listed itself keeps a Nothing parent and text, and GetRootNode treats it as a holder
    ''' of roots.
    ''' </summary>
    Private Sub BuildData(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
		Dim b As Boolean = True
		Dim b2 As Boolean = True
		Dim rv As New nodeValue
		If Not oHash.ContainsKey(sKey) Then
			oHash.Add(sKey, rv)
			b = False
		End If
		If Not oHash.ContainsKey(sFKey) Then
			oHash.Add(sFKey, rv)
			b2 = False
		End If

		If b And b2 AndAlso DirectCast(oHash.Item(sKey), nodeValue).parent IsNot Nothing Then Exit Sub

		Dim rvs As nodeValue = oHash.Item(sKey)
		rvs.parent = sFKey
		rvs.text = sText
		Dim rvp As nodeValue = oHash.Item(sFKey)
		If rvp.children Is Nothing Then
			ReDim rvp.children(0)
		Else
			' The children array grows by one slot for each child.
			ReDim Preserve rvp.children(UBound(rvp.children) + 1)
		End If
		rvp.children(UBound(rvp.children)) = sKey
		oHash.Item(sKey) = rvs
		oHash.Item(sFKey) = rvp
	End Sub

	''' <summary>
	''' Recursively adds the node for oRootKey and then its children, in the order they were added.
	''' A key missing from the hashtable adds nothing.
	''' </summary>
	Public Sub showTree(ByVal nodes As System.Web.UI.WebControls.TreeNodeCollection, ByRef oNodes As Hashtable, ByVal oRootKey As String)
		If Not oNodes.ContainsKey(oRootKey) Then Exit Sub
		Dim aNode As New TreeNodeEx
		Dim rv As nodeValue = oNodes.Item(oRootKey)
		aNode.Expanded = True
		aNode.Text = rv.text
		aNode.Value = oRootKey
		aNode.ImageUrl = "../images/dept.jpg"
		nodes.Add(aNode)
		'默认勾选
		If Not String.IsNullOrEmpty(hidrootDeptId.Value) AndAlso (hidrootDeptId.Value = oRootKey.Substring(1)) Then
			aNode.Selected = True
		End If
		If rv.children Is Nothing Then Exit Sub
		For Each sKey As String In rv.children
			Call showTree(aNode.ChildNodes, oNodes, sKey)
		Next
	End Sub

	''' <summary>
	''' Entries with no parent are only the placeholders made for unlisted superiors. Their children
	''' are the visible roots, filtered by the "T" or "O" prefix. Returns Nothing when no entry
	''' qualifies.
	''' </summary>
	Private Function GetRootNode(ByRef hash As Hashtable, ByVal isOuter As Boolean) As String()
		If hash Is Nothing OrElse hash.Count = 0 Then Return Nothing

		Dim roots() As String
		Dim cnt As Integer = 0
		Dim myEnum As IEnumerator = hash.GetEnumerator
		Do While myEnum.MoveNext
			Dim entry As Object = myEnum.Current
			Dim sKey As String = entry.key
			Dim rvs As nodeValue = entry.value
			If rvs.parent = Nothing Then
				If (sKey.StartsWith("T") AndAlso Not isOuter) Then

				ElseIf (sKey.StartsWith("O") AndAlso isOuter) Then

				Else
					Continue Do
				End If
				' With 2 roots collected and a placeholder holding 3 children, the array grows to
				' 5, the children are copied in at index 2, and cnt becomes 5.
				ReDim Preserve roots(cnt + rvs.children.Length - 1)
				rvs.children.CopyTo(roots, cnt)
				cnt = roots.Length
			End If
		Loop

		Return roots
	End Function

#End Region

	''' <summary>
	''' Runs after binding and postback events and sets each row's checkbox, taking it as control 1
	''' of the first cell. Built-in ids are checked and disabled. Ids in hidIds are checked, and
	''' disabled unless isShowChecked is set. Every other row is unchecked.
	''' </summary>
	Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

		Dim uIds As String = hidIds.Value
		Dim i As Integer

		For i = 0 To grd.Items.Count - 1
			Dim b As Boolean = False
			Dim item As DataGridItem = grd.Items(i)
			'options
			If hidbuiltInIds.Value <> "" Then
				If InStr("," & hidbuiltInIds.Value & ",", "," & item.Cells(Enum_tableCol.col_id).Text & ",") > 0 Then
					CType(item.Cells(Enum_tableCol.col_checked).Controls(1), HtmlInputCheckBox).Checked = True
					CType(item.Cells(Enum_tableCol.col_checked).Controls(1), HtmlInputCheckBox).Disabled = True
					b = True
				Else
					CType(item.Cells(Enum_tableCol.col_checked).Controls(1), HtmlInputCheckBox).Checked = False
				End If
			End If
			'项设置
			If InStr("," & uIds & ",", "," & item.Cells(Enum_tableCol.col_id).Text & ",") > 0 Then
				CType(item.Cells(Enum_tableCol.col_checked).Controls(1), HtmlInputCheckBox).Checked = True
				If Not b Then
					CType(item.Cells(Enum_tableCol.col_checked).Controls(1), HtmlInputCheckBox).Disabled = Not ViewState("isShowChecked")
				End If
			Else
				CType(item.Cells(Enum_tableCol.col_checked).Controls(1), HtmlInputCheckBox).Checked = False
			End If

			item = Nothing
		Next

	End Sub


End Class
End Namespace
