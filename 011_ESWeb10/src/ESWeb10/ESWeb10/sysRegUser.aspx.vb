' Lets an approver pass or reject a pending user registration. On first load the query string
' values are copied into ViewState, the name and department boxes are filled from there, and the
' grid is bound to the roles the current login may assign. On OK, the pass branch joins the values
' of the checked grid checkboxes, picks a department id and calls RegAudit with True, then may
' synchronise users to other databases. The reject branch calls RegAudit with False and the typed
' reason. Only on success does the page call the parent window's ReturnUsersSet(true).
Imports ESCal3.ESUser
Imports ESCMServer.ESBaseClass
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ESWeb10.ESWeb10
Public Class sysRegUser
    Inherits ESBasePage

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents tab1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents rdoPass As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdoNotPass As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtDept As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnSelDept As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents grd As System.Web.UI.WebControls.DataGrid
    Protected WithEvents txtReason As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnOk As System.Web.UI.WebControls.Button
    Protected WithEvents hidSuperDeptId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDeptId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidIsAllowOuter As System.Web.UI.HtmlControls.HtmlInputHidden

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not IsPostBack Then
            If (Not (mRm Is Nothing)) Then
                '主动多语言翻译
                Page.DataBind()
            End If
            ' Without a session connection the error is shown and loading stops before any
            ' ViewState or grid data is built.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If

            ' The order matters: InitInfo reads the ViewState keys that InitData writes.
            InitData()
            InitInfo()
            showData()
        End If
    End Sub

    Private Sub InitData()
        ' Every key is stored even when missing (as ""), so later ViewState reads never see
        ' Nothing. Trim(",") drops only outer commas, e.g. ",5,7," becomes "5,7".
        If Not (Request.QueryString("userId") Is Nothing) Then '加入用户名称不重的选项
            ViewState.Add("userId", Request.QueryString("userId").Trim(","))
        Else
            ViewState.Add("userId", "")
        End If
        If Not (Request.QueryString("userNames") Is Nothing) Then
            ViewState.Add("userNames", Request.QueryString("userNames").Trim(","))
        Else
            ViewState.Add("userNames", "")
        End If
        If Not (Request.QueryString("deptId") Is Nothing) Then
            ViewState.Add("deptId", Request.QueryString("deptId"))
        Else
            ViewState.Add("deptId", "")
        End If
        If Not (Request.QueryString("deptName") Is Nothing) Then
            ' Only deptName is URL-decoded again; the other values are stored as received.
            ViewState.Add("deptName", Server.UrlDecode(Request.QueryString("deptName")))
        Else
            ViewState.Add("deptName", "")
        End If
    End Sub

    '初始化当前操作人
    Private Sub InitInfo()
        txtName.Text = ViewState("userNames")
        txtDept.Value = ViewState("deptName")
        hidDeptId.Value = ViewState("deptId")
    End Sub

    Public Sub showData()
        BuildRoles()
    End Sub

    '指定角色分配的角色列表
    Private Sub BuildRoles()
        Dim i As Integer
        Dim esColl As New ESRoles
        Dim newRow As DataRow
        Dim myForDataTable As DataTable = New DataTable()
        Dim rlRepository As New ESRoleRepo
        Try
            ' The repository uses the connection state held by thisConn.
            rlRepository.Connect(thisConn.m_stateForEsCore3, "", "")
            'BuiltIn为True表示管理员角色
            esColl = rlRepository.GetList(False, "", False, True)
            If esColl Is Nothing Then
                errWindow.errDebug(Me, rlRepository.ErrNumber, rlRepository.ErrDescription, True)
                Exit Sub
            End If
            '建立DATAGRID数据源
            With myForDataTable
                .Columns.Add(New DataColumn("id", GetType(String)))
                .Columns.Add(New DataColumn("roleName", GetType(String)))
                .Columns.Add(New DataColumn("builtIn", GetType(String)))
            End With
            ' Only roles with CanAssign get a row. A login that is a department admin but not an
            ' admin skips roles whose BuiltInId is 2 through the jump to Label1; any other login
            ' sees every assignable role.
            For i = 0 To esColl.Count - 1
                With esColl.Item(i)
                    If .CanAssign Then
                        '非管理员用户，则不允许分配管理员角色
                        If thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin Then
                            If thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
                            Else
                                If .BuiltInId = 2 Then
                                    GoTo Label1
                                End If
                            End If
                        End If
                        newRow = myForDataTable.NewRow
                        newRow(0) = .Id
                        newRow(1) = .Name
                        ' builtIn is kept as the string "1" or "0", since the column type is
                        ' String.
                        newRow(2) = IIf(.BuiltIn, 1, 0)
                        myForDataTable.Rows.Add(newRow)
                    End If
Label1:
                    If Not .BuiltIn Then
                        Dim lstItem As ListItem = New ListItem()
                        lstItem.Text = .Name
                        lstItem.Value = .Id
                    End If
                End With
            Next i

            Dim dv As DataView = New DataView(myForDataTable)
            With Me.grd
                .CellPadding = 0
                .CellSpacing = 0
                .HeaderStyle.BackColor = Color.FromName("#c9d7e4")
                .HeaderStyle.Height = Unit.Parse("24px")
                .Width = Unit.Parse("100%")
                .DataSource = dv
                ' The handler is attached before DataBind so that it runs for the header and for
                ' each row.
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()
            End With
        Catch err As Exception
            errWindow.errDebug(Me, -3001, err.Message, True)
        Finally
            esColl = Nothing
        End Try
    End Sub

    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        ' Every item, header included, gets a 40px first cell and hidden cells 1 and 3, so each
        ' grid item must have at least four cells. Only the header's cell 2 gets the localised
        ' caption.
        e.Item.Cells.Item(0).Width = Unit.Parse("40px")
        e.Item.Cells.Item(1).Style.Add("display", "none")
        e.Item.Cells.Item(3).Style.Add("display", "none")
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells.Item(2).Text = mRm.GetString("S00664")
        End If
    End Sub

    '确认按钮
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            Dim i As Int16
            Dim cBox As HtmlControls.HtmlInputCheckBox

            Dim userNames As String = ""
            Dim reason As String = ""
            Dim userRepo As New ESUserRepo
            Dim deptId As Integer = 0

            userRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            '判断是否通过
            If rdoPass.Checked = True Then
                '获取用户名
                For i = 0 To grd.Items.Count - 1
                    ' The checkbox is taken as the second control of the first cell. If the cast
                    ' fails, the exception goes to the Catch and RegAudit is never called.
                    cBox = CType(grd.Items(i).Cells(0).Controls(1), HtmlControls.HtmlInputCheckBox)
                    If cBox.Checked Then
                        userNames = userNames & cBox.Value & ","
                    End If
                Next
                ' The trailing comma from the loop is removed, e.g. "3,8," becomes "3,8". If
                ' nothing is checked, an empty string is sent.
                userNames = userNames.Trim(",")
                If String.IsNullOrEmpty(hidDeptId.Value) Then
                    deptId = 2 '第一层级部门的父部门ID为2(自定义首层部门Id为2)
                Else
                    ' A non-numeric hidden value makes Integer.Parse throw, and the Catch below
                    ' reports it.
                    deptId = Integer.Parse(hidDeptId.Value)
                End If

                If Not userRepo.RegAudit(ViewState("userId"), True, deptId, userNames, "") Then
                    ' Err.Raise turns the repository's failure flag into an exception, so the
                    ' error number and description reach the Catch.
                    Err.Raise(userRepo.ErrNumber, , userRepo.ErrDescription)
                End If
                '2018-9-30是否要将用户信息、角色、组、身份关系同步到其他环境
                Dim optionRepo As New ESSysSettingRepo
                optionRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem", "")
                Dim optionObj As cESSysSetting = optionRepo.GetOption(False)
                ' Synchronisation runs only when the setting object is found and
                ' ConsolidatedAccount is True; the audit has already succeeded by then.
                If optionObj IsNot Nothing AndAlso optionObj.ConsolidatedAccount = True Then
                    userRepo.SynchronousUserToOtherdb("")
                End If
            Else
                reason = Trim(txtReason.Text) '原因
                ' Rejection passes the raw hidden department string and an empty role list, with
                ' no default of 2.
                If Not userRepo.RegAudit(ViewState("userId"), False, hidDeptId.Value, "", reason) Then
                    Err.Raise(userRepo.ErrNumber, , userRepo.ErrDescription)
                End If
            End If
            ' This script is written only when no exception was raised above.
            Response.Write("<script type='text/javascript' language='javascript'>window.parent.ReturnUsersSet(true);</script>")
        Catch err As Exception
            errWindow.errDebug(Me, -3001, err.Message, True)
            ' After the error is shown, the client-side onClickRdo script is run as well.
            errWindow.innerScript(Me, "onClickRdo()", "JavaScript", "showMsgClientScript", True, 1)
        End Try
    End Sub
End Class
End Namespace
