' A user-picker page. On first load it copies the optional query-string selections into ViewState
' and hidden fields, builds a department tree, then renders a table of users with checkboxes. The
' tree is built in two passes. BuildTree reads the departments and feeds each one to BuildData,
' which links it into a Hashtable keyed by a "T" or "O" prefix plus the id. showTree then walks
' that table recursively from the pseudo-roots "T0" and "O0". InitData must run before showTree
' and showData, because both read the ViewState values it sets (depts, rootDeptId, userIds,
' isShowChecked).
Imports ESBase.ESPrg.Utils
Imports ESCal3.ESCal3GlobalVar

Imports ESDm.Security.ESSecurityModule
Imports ESDm.Security
Imports ESDm.DataDefine
Imports System.Web.UI.HtmlControls
Imports System.Web

Namespace ESWeb10.ESWeb10
Public Class frmSelectUserS
    Inherits ESBasePage


    ''' <summary>
    ''' Indexes into each row's Cells collection; the order must match the five cells created per
    ''' row in showData, so adding a column means changing both the enum and the 0 To 4 loops.
    ''' </summary>
    Private Enum Enum_tableCol
        col_checked = 0
        col_id
        col_deptName
        col_name
        col_login
    End Enum

    ''' <summary>
    ''' One tree entry in the Hashtable: the parent key, the child keys in the order they were
    ''' linked, and the department name shown on the node.
    ''' </summary>
    Public Structure nodeValue
        Dim parent As String
        Dim children() As String
        Dim text As String
    End Structure

    Dim thisstyle As inc.styleInfo
    Dim keyStyle As inc.esKeyNameForGet
    Private m_oXml As New Xml.XmlDocument
    Private m_oMenuRoot As Xml.XmlElement


    ''' <summary>
    ''' Without a session connection the page reports the error and stops. The tree and the user
    ''' table are built only on the first request, not on postbacks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        If Not (mRm Is Nothing) Then
            Page.DataBind()
        End If
        If Not IsPostBack Then
            InitData()
            BuildTree()
            showData()

            If ViewState("index") = "" Then
            End If
        End If
    End Sub
    ''' <summary>
    ''' Every query parameter is optional. A missing one becomes "", except rootDeptId, which
    ''' becomes 0, and isShowChecked, which becomes False. Names, Depts, DNames and Logins are
    ''' URL-decoded; Ids, index and rootDeptId are stored as given.
    ''' </summary>
    Private Sub InitData()
        If Not Request.QueryString("Ids") Is Nothing Then
            ViewState("userIds") = Request.QueryString("Ids")
        Else
            ViewState("userIds") = ""
        End If

        If Not Request.QueryString("Names") Is Nothing Then
            ViewState("userNames") = Server.UrlDecode(Request.QueryString("Names"))

        Else
            ViewState("userNames") = ""
        End If

        If Not Request.QueryString("Depts") Is Nothing Then
            ViewState("depts") = Server.UrlDecode(Request.QueryString("Depts"))

        Else
            ViewState("depts") = ""
        End If

        If Not Request.QueryString("DNames") Is Nothing Then
            ViewState("DNames") = Server.UrlDecode(Request.QueryString("DNames"))

        Else
            ViewState("DNames") = ""
        End If

        '索引
        If Not Request.QueryString("index") Is Nothing Then
            ViewState("index") = Request.QueryString("index")
        Else
            ViewState("index") = ""
        End If

        If Not Request.QueryString("rootDeptId") Is Nothing Then
            ViewState("rootDeptId") = Request.QueryString("rootDeptId")
        Else
            ViewState("rootDeptId") = 0
        End If

        '登录名
        If Not Request.QueryString("Logins") Is Nothing Then
            ViewState("Logins") = Server.UrlDecode(Request.QueryString("Logins"))
        Else
            ViewState("Logins") = ""
        End If

        '是否显示已选
        If Not Request.QueryString("isShowChecked") Is Nothing Then
            ' Only the exact value "1" gives True; any other value, such as "true" or "0", gives
            ' False.
            ViewState("isShowChecked") = Request.QueryString("isShowChecked") = "1"
        Else
            ViewState("isShowChecked") = False
        End If

        ' Mirrors the stored values into page controls. hidisShowChecked holds 1 or 0 rather than
        ' a Boolean.
        txtNames.Text = ViewState("userNames")
        hidIds.Value = ViewState("userIds")
        hidDNames.Value = ViewState("DNames")
        hidDepts.Value = ViewState("depts")
        hidrootDeptId.Value = ViewState("rootDeptId")
        hidLogin.Value = ViewState("Logins")

        hidisShowChecked.Value = IIf(ViewState("isShowChecked"), 1, 0)
    End Sub
    ''' <summary>
    ''' Lists the users under the chosen root department as an HTML table in divUsers. Users whose
    ''' ids appear in ViewState("userIds") get pre-ticked checkboxes.
    ''' </summary>
    Private Sub showData()
        Dim oUsers As New ESUsers
        Dim oUserRepo As New ESUserRepo
        Try
            oUserRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            Dim lRootDeptId As Integer = 0

            ' A rootDeptId of 0 means no root was passed, so the department looked up by the key
            ' "_root" supplies the id.
            If ViewState("rootDeptId") = 0 Then
                Dim oDeptRepo As New ESDeptRepo
                oDeptRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                Dim oRoot As ESDept = oDeptRepo.GetOne("_root")
                lRootDeptId = oRoot.Id

            Else
                lRootDeptId = ViewState("rootDeptId")

            End If


            Try
                ' If the user list cannot be read, the repository's error is reported and no table
                ' is added.
                oUsers = oUserRepo.GetList("", 0, -1, lRootDeptId.ToString, True, "", False, 0, False) '支持所负责的部门检查
            Catch ex As Exception
                errWindow.errDebug(Me, oUserRepo.ErrNumber, oUserRepo.ErrDescription, True)
                Exit Sub
            End Try

            ' With no users, divUsers stays empty.
            If oUsers.Count = 0 Then Exit Sub
            Dim tb As New HtmlTable
            tb.ID = "TbUsers"
            tb.CellPadding = 0
            tb.CellSpacing = 0
            tb.Attributes.Add("onclick", "SetUsers()")
            tb.Attributes.Add("style", "  width:100%;border-collapse:collapse;")
            tb.Attributes.Add("border", "1")

            Dim row As HtmlTableRow
            Dim cell As HtmlTableCell
            Dim i As Integer
            ' The header row has five cells in enum order; the id column is hidden but kept so
            ' each row carries the user id.
            row = New HtmlTableRow
            For i = 0 To 4
                cell = New HtmlTableCell
                row.Cells.Add(cell)
            Next
            row.Cells(Enum_tableCol.col_checked).InnerHtml = mRm.GetString("S00426")
            row.Cells(Enum_tableCol.col_id).Style.Add("display", "none")
            row.Cells(Enum_tableCol.col_deptName).InnerHtml = mRm.GetString("S00662")
            row.Cells(Enum_tableCol.col_name).InnerHtml = mRm.GetString("S00017")
            row.Cells(Enum_tableCol.col_login).InnerHtml = mRm.GetString("S00630")
            row.Attributes.Add("style", "background-color:#c9d7e4;height:24px;")
            tb.Rows.Add(row)


            For i = 0 To oUsers.Count - 1
                ' The logged-in user is never listed, so they cannot pick themselves.
                If oUsers.Item(i).Id = thisConn.m_stateForEsCore3.loginInfo.userId Then
                    Continue For
                End If
                row = New HtmlTableRow
                Dim k As Integer
                For k = 0 To 4
                    cell = New HtmlTableCell
                    row.Cells.Add(cell)
                Next
                Dim cb As New HtmlInputCheckBox

                row.Cells(Enum_tableCol.col_checked).Controls.Add(cb)
                row.Cells(Enum_tableCol.col_checked).Width = "40px"


                row.Cells(Enum_tableCol.col_id).InnerText = oUsers.Item(i).Id

                row.Cells(Enum_tableCol.col_id).Style.Add("display", "none")
                row.Cells(Enum_tableCol.col_deptName).InnerText = oUsers.Item(i).DeptName
                row.Cells(Enum_tableCol.col_deptName).Width = "400px"
                row.Cells(Enum_tableCol.col_name).InnerText = oUsers.Item(i).Name
                row.Cells(Enum_tableCol.col_name).Width = "400px"
                row.Cells(Enum_tableCol.col_login).InnerText = oUsers.Item(i).Login
                row.Cells(Enum_tableCol.col_login).Width = "400px"

                ' Both the list and the id are wrapped in commas so that only whole ids match. For
                ' userIds "3,15", id 5 searches ",5," in ",3,15," and is not found, while id 15
                ' finds ",15,".
                If InStr("," & ViewState("userIds") & ",", "," & oUsers.Item(i).Id & ",") > 0 Then
                    CType(row.Cells(Enum_tableCol.col_checked).Controls(0), HtmlInputCheckBox).Checked = True
                    ' A pre-selected user's checkbox is locked unless isShowChecked was "1".
                    CType(row.Cells(Enum_tableCol.col_checked).Controls(0), HtmlInputCheckBox).Disabled = Not (ViewState("isShowChecked"))
                End If

                tb.Rows.Add(row)
            Next
            divUsers.Controls.Add(tb)
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message is the full text of the
            ' original.
            Throw New Exception(ex.ToString)
        Finally
            oUsers = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Loads the departments and turns them into TreeView nodes, listing internal departments first
    ''' and outer ones after.
    ''' </summary>
    Private Sub BuildTree()
        Dim oDepts As New ESDepts
        Dim oHome As New ESHome
        Dim oDictDept As New Hashtable

        Try
            Dim oHomeRepo As New ESHomeRepo()
            Dim oDeptRepo As New ESDeptRepo()
            oHomeRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oDeptRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oHome = oHomeRepo.GetOne(True)
            ' When the home record allows outer departments, the list is fetched with -1;
            ' otherwise it is fetched with 0.
            If oHome.AllowOuter Then
                oDepts = oDeptRepo.GetList(-1, "")
                If oDeptRepo.ErrNumber Then
                    errWindow.errDebug(Me, oDeptRepo.ErrNumber, oDeptRepo.ErrDescription, True)
                    Exit Sub
                End If
            Else
                oDepts = oDeptRepo.GetList(0, "")
                If oDeptRepo.ErrNumber Then
                    errWindow.errDebug(Me, oDeptRepo.ErrNumber, oDeptRepo.ErrDescription, True)
                    Exit Sub
                End If
            End If

            If oDepts.Count = 0 Then Exit Sub
            Dim k As Integer
            Dim oDept As ESDept
            For k = 0 To oDepts.Count - 1
                oDept = oDepts.Item(k)
                ' The prefix keeps internal and outer departments apart in one Hashtable: internal
                ' 7 becomes "T7" and outer 7 becomes "O7". The parent gets the same prefix, so an
                ' outer department links under an outer parent.
                If oDept.IsOuter Then
                    BuildData(oDictDept, "O" & oDept.Id, "O" & oDept.SuperId, oDept.Name)
                Else
                    BuildData(oDictDept, "T" & oDept.Id, "T" & oDept.SuperId, oDept.Name)
                End If
                oDept = Nothing
            Next
            ' Departments with SuperId 0 hang under "T0" or "O0". If no such key exists, CType of
            ' Nothing yields an empty nodeValue whose children are Nothing, so that branch is
            ' skipped.
            Dim oRootNode As nodeValue = CType(oDictDept.Item("T0"), nodeValue)
            If Not oRootNode.children Is Nothing Then
                For Each stemp As String In oRootNode.children
                    showTree(tvTreeView.Nodes, oDictDept, stemp)
                Next
            End If
            oRootNode = CType(oDictDept.Item("O0"), nodeValue)
            If Not oRootNode.children Is Nothing Then
                For Each stemp As String In oRootNode.children
                    showTree(tvTreeView.Nodes, oDictDept, stemp)
                Next
            End If

        Catch qp_err As Exception
            Throw New Exception(qp_err.ToString)
        Finally
            oDepts = Nothing
            oHome = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Links sKey under sFKey and creates empty entries for either key when it is absent. This lets
    ''' a child arrive before its parent and still be attached once the parent's own entry is filled
    ''' in. Example: on an empty table, ("T5","T0","Sales") creates both entries, sets T5.parent to
    ''' "T0" and T0.children to {"T5"}.
    ''' </summary>
    Private Sub BuildData(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        Dim oNode As nodeValue, fNode As nodeValue
        Dim blnHasNode As Boolean = True, blnHasParent As Boolean = True
        If Not oHash.ContainsKey(sKey) Then
            Dim onodevalue As New nodeValue
            oHash.Add(sKey, onodevalue)
            blnHasNode = False
        End If
        If Not oHash.ContainsKey(sFKey) Then
            Dim onodevalue As New nodeValue
            oHash.Add(sFKey, onodevalue)
            blnHasParent = False
        End If
        ' If the key is already linked to this parent, nothing is linked, so a repeated key and
        ' parent pair adds no second child.
        oNode = CType(oHash.Item(sKey), nodeValue)
        If blnHasNode And blnHasParent And oNode.parent = sFKey Then Exit Sub
        oNode.parent = sFKey
        oNode.text = sText

        fNode = CType(oHash.Item(sFKey), nodeValue)
        If fNode.children Is Nothing Then
            ' The children array grows by one slot per linked child, preserving earlier entries.
            ReDim fNode.children(0)
        Else
            ReDim Preserve fNode.children(UBound(fNode.children) + 1)
        End If
        fNode.children(UBound(fNode.children)) = sKey
        ' nodeValue is a structure, so oNode and fNode are copies; without writing them back, the
        ' Hashtable would keep the old values.
        oHash.Item(sKey) = oNode
        oHash.Item(sFKey) = fNode
    End Sub
    ''' <summary>
    ''' Adds the node for oRootKey under nodes, then recurses depth-first into its children in link
    ''' order. Keys missing from the table add nothing.
    ''' </summary>
    Sub showTree(ByVal nodes As System.Web.UI.WebControls.TreeNodeCollection, ByRef oNodes As Hashtable, ByVal oRootKey As String)
        If Not oNodes.ContainsKey(oRootKey) Then Exit Sub
        Dim onode As New TreeNodeEx
        Dim ocnode As nodeValue = CType(oNodes.Item(oRootKey), nodeValue)
        ' Every node starts expanded, so the whole tree is visible.
        onode.Expanded = True
        onode.Text = ocnode.text
        onode.Value = oRootKey
        If ViewState("depts") <> "" Then
            ' The prefix is stripped before matching against the comma-wrapped depts list, so
            ' "O12" is compared as ",12,".
            If InStr("," & ViewState("depts") & ",", "," & oRootKey.Replace("T", "").Replace("O", "") & ",") > 0 Then
                onode.Selected = True
            End If
        End If
        nodes.Add(onode)
        ' A leaf ends the recursion.
        If ocnode.children Is Nothing Then Exit Sub
        For Each stemp As String In ocnode.children
            showTree(onode.ChildNodes, oNodes, stemp)
        Next
    End Sub


End Class
End Namespace
