' Shows the users of one role in a DataGrid and saves that grid back to the role as its user list.
' InitData copies roleId, roleName and builtIn from the query string into ViewState on the first
' request only. GetAllUsers runs on every load, postbacks included, so the grid is rebound before
' btnOk_Click reads its cells. The hidden field hidAclUsers can replace the role's stored users
' with a list supplied by the client. Both buttons end by calling AfterRoleUser on the parent
' window.
Imports System.Data
Imports System.Web.UI.WebControls
Imports CLDBCommon
Imports ESBasic
Imports ESCore
Imports ESWeb10.ESWeb10

Namespace ESWeb10.ESWeb10
Public Class sysRoleUser
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a session connection every repository call would fail, so the page reports the
        ' error and stops here.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        '若需要多语言支持，则在本函数中调用Page.DataBind();
        If Not mRm Is Nothing Then
            Me.Page.DataBind()
        End If

        If Page.IsPostBack = False Then
            Call InitData()

            ' On the first request the grid is only built when both role id and role name arrived
            ' in the query string.
            If Me.ViewState("roleId") = "" Or Me.ViewState("roleName") = "" Then Exit Sub
            Call GetAllUsers()
        Else
            GetAllUsers()
        End If
    End Sub

    Private Sub InitData()
        If Not Request.QueryString("roleId") Is Nothing Then Me.ViewState("roleId") = Request.QueryString("roleId") Else Me.ViewState("roleId") = ""
        If Not Request.QueryString("roleName") Is Nothing Then Me.ViewState("roleName") = Server.UrlDecode(Request.QueryString("roleName")) Else Me.ViewState("roleName") = ""
        ' Stored as a Boolean: only the value "1" counts as a built-in role.
        If Not Request.QueryString("builtIn") Is Nothing Then Me.ViewState("builtIn") = (Request.QueryString("builtIn") = "1") Else Me.ViewState("builtIn") = False
        Me.txtName.Value = Me.ViewState("roleName")
        Me.txtName.Disabled = True
    End Sub

    Private Sub GetAllUsers()
        Dim iLoop As Integer
        Dim lUserList As ESUsers
        lUserList = New ESUsers

        Dim oHome As New ESHome()
        Dim oUserRepo As New ESUserRepo()
        Dim oHomeRepo As New ESHomeRepo()

        Dim roleUser As ESUser
        Dim userRow As DataRow
        Dim filterStr As String
        Dim dt As New DataTable

        Dim users As String
        users = ""

        ' The client list is wrapped in commas, so "3,7" becomes ",3,7,". The single value "null"
        ' becomes ",null,", which shows an empty grid.
        filterStr = IIf(hidAclUsers.Value <> "", "," & hidAclUsers.Value & ",", "")
        Try

            oUserRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oHomeRepo.Connect(thisConn.m_stateForEsCore3, "", "")

            oHome = oHomeRepo.GetOne(True)
            hidIsOuter.Value = IIf(oHome.AllowOuter, 1, 0)

            If filterStr <> "" Then
                If filterStr = ",null," Then
                    ' lUserList is still the empty ESUsers created above, so the label shows a
                    ' count of 0 and the grid has no rows.
                    GoTo addGridColumns
                End If

                ' The client list is passed as a filter argument with role id 0, in place of the
                ' role's stored users.
                lUserList = oUserRepo.GetList("", 0, -1, "", False, hidAclUsers.Value, False, 0, False)
                If lUserList Is Nothing Then
                    errWindow.errDebug(Me, oUserRepo.ErrNumber, oUserRepo.ErrDescription, True)
                    Exit Sub
                End If
            Else
                lUserList = oUserRepo.GetList("", Me.ViewState("roleId"), -1, "", False, "", False, 0, False)
                If lUserList Is Nothing Then
                    errWindow.errDebug(Me, oUserRepo.ErrNumber, oUserRepo.ErrDescription, True)
                    Exit Sub
                End If
            End If

addGridColumns:
            lblCount.InnerText = mRm.GetString("S00667") & lUserList.Count & mRm.GetString("S00668")

            With dt
                Call .Columns.Add(New DataColumn("id", GetType(String)))
                Call .Columns.Add(New DataColumn("builtIn", GetType(String)))

                ' Captions come from resource strings, but rows are filled by column position, so
                ' the column order must not change.
                Call .Columns.Add(New DataColumn(mRm.GetString("S00321"), GetType(String)))
                Call .Columns.Add(New DataColumn(mRm.GetString("S00328"), GetType(String)))
                Call .Columns.Add(New DataColumn("depId", GetType(String)))
            End With

            For iLoop = 0 To lUserList.Count - 1
                roleUser = lUserList.Item(iLoop)
                userRow = dt.NewRow
                userRow(0) = roleUser.Id
                userRow(1) = IIf(roleUser.BuiltIn = True, 1, 0)
                userRow(2) = roleUser.Name
                userRow(3) = roleUser.DeptName
                userRow(4) = roleUser.DeptId

                dt.Rows.Add(userRow)

                ' Built-in user ids are collected only when the role itself is built in. For ids 1
                ' and 4 this gives ",1,4", and Mid drops the leading comma to give "1,4".
                If roleUser.BuiltIn And Me.ViewState("builtIn") Then
                    users = users & "," & roleUser.Id
                End If

                roleUser = Nothing
            Next

            Dim tableView As DataView
            tableView = New DataView(dt)

            hidBuiltIn.Value = Mid(users, 2)

            With Me.grd
                .Width = Unit.Parse("98%")
                .CellPadding = 0
                .CellSpacing = 0
                .HeaderStyle.BackColor = Drawing.Color.FromName("#c9d7e4")
                .HeaderStyle.Height = Unit.Parse("24px")
                .DataSource = tableView
                ' The handler is attached before DataBind so that it runs for every bound item,
                ' header included.
                AddHandler .ItemDataBound, AddressOf Me.grid_itemDataBound
                .DataBind()
            End With

        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            lUserList = Nothing
            oHome = Nothing
        End Try
    End Sub

    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        ' Grid cells sit one position after the table columns: cell 1 is id, cell 2 builtIn, cell
        ' 5 depId. btnOk_Click reads the cells by these same indices.
        e.Item.Cells(0).Width = Unit.Parse("40px")
        e.Item.Cells(1).Style.Add("display", "none")
        e.Item.Cells(2).Style.Add("display", "none")
        e.Item.Cells(5).Style.Add("display", "none")
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Dim index As Integer
        Dim role As New ESRole

        ' Saving needs a role id other than empty or zero and a role name.
        If Me.ViewState("roleId") = "" OrElse Me.ViewState("roleId") = 0 OrElse Me.ViewState("roleName") = "" Then Exit Sub
        Try

            Dim lUsers As New ESRoleUsers
            Dim oUserRepo As New ESUserRepo
            Dim oRoleRepo As New ESRoleRepo
            Dim aUser As New ESUser


            oUserRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oRoleRepo.Connect(thisConn.m_stateForEsCore3, "", "")

            ' Only the rows currently in the grid are saved, so a client-supplied list replaces
            ' the role's earlier users.
            For index = 0 To grd.Items.Count - 1
                Dim roleUser As ESRoleUser
                roleUser = New ESRoleUser

                ' The user is loaded only to compare its primary department with the department
                ' ids in the row.
                aUser = oUserRepo.GetOne(CInt(grd.Items(index).Cells(1).Text), Nothing, False, False, False, False, Nothing)

                With roleUser
                    .UserId = CInt(grd.Items(index).Cells(1).Text)
                    .UserName = grd.Items(index).Cells(3).Text
                    .DeptIds = grd.Items(index).Cells(5).Text

                    ' Empty ids give no department scope. A value equal to the user's DeptId, such
                    ' as "12" for 12, gives PrimaryDept. Any other value gives Specified.
                    If String.IsNullOrEmpty(.DeptIds) Then
                        .DeptScope = ESCore.DeptScopeType.[Nothing]
                        .DeptNames = ""
                    ElseIf .DeptIds = CStr(aUser.DeptId) Then
                        .DeptScope = ESCore.DeptScopeType.PrimaryDept
                        .DeptNames = grd.Items(index).Cells(4).Text
                    Else
                        .DeptScope = ESCore.DeptScopeType.Specified
                        .DeptNames = grd.Items(index).Cells(4).Text
                    End If
                End With

                lUsers.Add(roleUser)
            Next

            oRoleRepo.Connect(thisConn.m_stateForEsCore3, "", "")

            role = oRoleRepo.GetOne(Me.ViewState("roleId"), False)
            If role Is Nothing Then
                errWindow.errDebug(Me, oRoleRepo.ErrNumber, oRoleRepo.ErrDescription, True)
                Exit Sub
            End If

            ' The role's whole user list is replaced, not merged with its existing users.
            role.Users = lUsers

            aUser = Nothing

            If Not oRoleRepo.Save(role, Nothing) Then
                errWindow.errDebug(Me, oRoleRepo.ErrNumber, oRoleRepo.ErrDescription, True)
                Exit Sub
            End If

            ' Tells the hosting parent window that the dialog has finished.
            Response.Write("<script type='text/javascript' language='javascript'>window.parent.AfterRoleUser();</script>")
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            role = Nothing
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Cancel sends the same notification without saving anything.
        Response.Write("<script type='text/javascript' language='javascript'>window.parent.AfterRoleUser();</script>")
    End Sub
End Class
End Namespace
