' Two ASP.NET pages shown inside a parent frame, one to create or edit a department and one to
' choose a department's administrators. On the first request each page's Page_Load runs InitData,
' which copies query string values into ViewState, and then showData, which reads those keys to
' fill the form. Database work goes through repositories such as ESDeptRepo, which must be
' connected to the session's state before use. These calls report most failures through ErrNumber
' and ErrDescription, which the page shows with errWindow.errDebug. Each page ends by writing a
' script that calls a function on window.parent.
Imports System.Web.UI.WebControls

Namespace ESWeb10.ESWeb10
''' <summary>
''' Edits one department, or creates one when no "dept" parameter is given; the ViewState keys set
''' by InitData carry the request parameters across postbacks.
''' </summary>
Public Class sysDept
    Inherits ESBasePage

    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtNo As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSuperDept As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnSelectDept As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents chkOrg As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hidSuperId As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidIsOuter As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' The session check runs on every request, postbacks included, and stops the page when "conn"
    ''' is missing; InitData and showData run only on the first request, while controls keep their
    ''' values through postbacks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If

        If Not mRm Is Nothing Then
            Page.DataBind()
        End If

        If Not IsPostBack Then
            InitData()
            showData()
        End If
    End Sub


    ''' <summary>
    ''' Every key is set, to an empty string when its parameter is absent, so the later comparisons
    ''' with "" and "1" never see Nothing; only dept and superDeptName are URL-decoded again.
    ''' </summary>
    Private Sub InitData()
        If Not Request.QueryString("dept") Is Nothing Then
            ViewState("dept") = Server.UrlDecode(Request.QueryString("dept"))
        Else
            ViewState("dept") = ""
        End If

        If Not Request.QueryString("isOuter") Is Nothing Then
            ViewState("isOuter") = Request.QueryString("isOuter")
        Else
            ViewState("isOuter") = ""
        End If

        If Not Request.QueryString("superDeptId") Is Nothing Then
            ViewState("superDeptId") = Request.QueryString("superDeptId")
        Else
            ViewState("superDeptId") = ""
        End If

        If Not Request.QueryString("superDeptName") Is Nothing Then
            ViewState("superDeptName") = Server.UrlDecode(Request.QueryString("superDeptName"))
        Else
            ViewState("superDeptName") = ""
        End If

        If Not Request.QueryString("deptNo") Is Nothing Then
            ViewState("deptNo") = Request.QueryString("deptNo")
        Else
            ViewState("deptNo") = ""
        End If

        ' These query values only prefill a new department; in edit mode showData overwrites both
        ' with the stored parent, and btnOk_Click reads the parent id from hidSuperId, not from
        ' txtSuperDept.
        txtSuperDept.Value = ViewState("superDeptName")
        hidSuperId.Value = ViewState("superDeptId")
        txtSuperDept.Disabled = True

        If Not Request.QueryString("isOuter") Is Nothing Then
            hidIsOuter.Value = Request.QueryString("isOuter")
        Else
            hidIsOuter.Value = ""
        End If
    End Sub

    Private Sub showData()
        Dim lngSuperId As Integer
        Dim dept As New ESDept
        Dim repo1 As ESDeptRepo
        Dim home As New ESHome
        repo1 = New ESDeptRepo
        Dim repo2 As New ESHomeRepo
        Try
            repo2.Connect(thisConn.m_stateForEsCore3, "", "")
            home = repo2.GetOne(True)
            ' Departments flagged with isOuter "1" cannot have their organisation flag changed.
            If ViewState("isOuter") = "1" Then
                chkOrg.Enabled = False
            End If
            ' A non-empty dept name means edit mode; the record itself is looked up by deptNo, so
            ' both parameters must be supplied together.
            If ViewState("dept") <> "" Then
                txtName.Value = ViewState("dept")

                repo1.Connect(thisConn.m_stateForEsCore3, "", "")
                dept = repo1.GetOne(ViewState("deptNo").ToString)
                ' The repository signals failure through ErrNumber rather than by throwing, so it
                ' is checked after each GetOne.
                If repo1.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, repo1.ErrNumber, repo1.ErrDescription, True)
                    Exit Sub
                End If

                lngSuperId = dept.SuperId
                txtNo.Value = dept.No
                chkOrg.Checked = dept.IsOrg
                ' The stored parent id replaces the superDeptId passed in the query.
                hidSuperId.Value = lngSuperId

                dept = Nothing
                ' The same connected repository is reused for a second lookup by the parent's
                ' numeric id, whose Name fills the parent field.
                dept = repo1.GetOne(lngSuperId)
                If repo1.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, repo1.ErrNumber, repo1.ErrDescription, True)
                    Exit Sub
                End If
                txtSuperDept.Value = dept.Name
            End If
            ' Users who are neither admin nor department admin get a read-only form: saving and
            ' choosing a parent are both disabled.
            If Not thisConn.m_stateForEsCore3.loginInfo.isAdmin AndAlso Not thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin Then
                btnOk.Enabled = False
                btnSelectDept.Disabled = True
            End If
        Catch ex As Exception
            ' Any exception is reported with the fixed code -3001.
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            dept = Nothing
            home = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Saves the form; in edit mode the stored record is loaded first, so properties not on the
    ''' form keep their saved values, otherwise a new ESDept is filled.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim dept As New ESDept
        Dim repo As New ESDeptRepo
        Try
            If Not Valid() Then Exit Sub

            repo.Connect(thisConn.m_stateForEsCore3, "", "")

            If ViewState("dept") <> "" Then
                dept = repo.GetOne(ViewState("deptNo").ToString)
            End If
            dept.Name = txtName.Value
            dept.No = txtNo.Value
            ' An empty hidden parent id means SuperId 0; otherwise the string is converted
            ' implicitly, so a non-numeric value throws and is reported by the Catch.
            If hidSuperId.Value = "" Then
                dept.SuperId = 0
            Else
                dept.SuperId = hidSuperId.Value
            End If

            ' The outer flag comes from the ViewState copy of the query, not from hidIsOuter.
            dept.IsOuter = (ViewState("isOuter") = "1")
            dept.IsOrg = chkOrg.Checked

            Dim errMsg As String = ""

            ' CheckUnique runs before Save and supplies its own message in errMsg when the number
            ' or name clashes.
            If Not repo.CheckUnique(dept, errMsg) Then
                errWindow.errDebug(Me, -3001, errMsg, True)
                Exit Sub
            End If
            If Not repo.Save(dept, Nothing) Then
                errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                Exit Sub
            End If

            ' Success tells the parent window true; btnCancel_Click sends false.
            Response.Write("<script type='text/javascript' language='javascript'>window.parent.ReturnDeptsSet(true);</script>")

        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            dept = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Number and name are both required; values of only spaces count as empty after Trim.
    ''' </summary>
    Private Function Valid() As Boolean
        If txtNo.Value.Trim = "" Or txtName.Value.Trim = "" Then
            errWindow.errDebug(Me, 690, mRm.GetString("S00690"), True)
            Return False
        End If
        Return True
    End Function


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Write("<script type='text/javascript' language='javascript'>window.parent.ReturnDeptsSet(false);</script>")
    End Sub
End Class

''' <summary>
''' Shows the candidate users in a grid, ticks the department's current administrators and saves the
''' ticked ones.
''' </summary>
Public Class sysDeptAdmin
    Inherits ESBasePage

    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents divRoles As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents grd As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Unlike sysDept, the session check runs only on the first request; when deptId or deptName is
    ''' missing the page stops after InitData and the grid stays empty.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If

            If Not mRm Is Nothing Then
                Page.DataBind()
            End If

            InitData()

            If ViewState("deptId") = "" Or ViewState("deptName") = "" Then Exit Sub

            showData()
        End If
    End Sub


    Private Sub InitData()
        If Not Request.QueryString("deptId") Is Nothing Then
            ViewState("deptId") = Request.QueryString("deptId")
        Else
            ViewState("deptId") = ""
        End If

        If Not Request.QueryString("deptName") Is Nothing Then
            ViewState("deptName") = Server.UrlDecode(Request.QueryString("deptName"))
        Else
            ViewState("deptName") = ""
        End If

        ' The field takes the query value directly rather than the decoded ViewState copy and is
        ' shown read-only.
        txtName.Value = Request.QueryString("deptName")
        txtName.Disabled = True
    End Sub

    Private Sub showData()
        Dim i As Integer
        Dim users As New ESUsers
        Dim dept As New ESDept
        Dim repoUser As New ESUserRepo
        Dim repo As New ESDeptRepo
        Dim dataRow As DataRow
        Dim strAdmin As String
        Dim dt As New DataTable
        Dim name As String
        Try
            repoUser.Connect(thisConn.m_stateForEsCore3, "", "")

            ' Candidates come from a "Dept Admin" list filtered by the login's chargeDeptId;
            ' Nothing from GetList means failure, while an empty list just gives an empty grid.
            users = repoUser.GetList("Dept Admin", 0, -1, thisConn.m_stateForEsCore3.loginInfo.chargeDeptId, False, "", False, 0, False)
            If users Is Nothing Then
                errWindow.errDebug(Me, repoUser.ErrNumber, repoUser.ErrDescription, True)
                Exit Sub
            End If


            ' Columns are filled by position in the order id, name, dept, one row per user.
            With dt
                .Columns.Add(New DataColumn("id", GetType(String)))
                .Columns.Add(New DataColumn("name", GetType(String)))
                .Columns.Add(New DataColumn("dept", GetType(String)))
            End With

            For i = 0 To users.Count - 1
                dataRow = dt.NewRow

                dataRow(0) = users(i).Id
                dataRow(1) = users(i).Name
                dataRow(2) = users(i).DeptName

                dt.Rows.Add(dataRow)
            Next i

            Dim dv As New DataView(dt)

            With grd
                .CellPadding = 0
                .CellSpacing = 0
                .Width = Unit.Parse("98%")
                .HeaderStyle.BackColor = System.Drawing.Color.FromName("#c9d7e4")
                .HeaderStyle.Height = Unit.Parse("24px")
                .DataSource = dv
                ' The handler is attached before DataBind so it styles every item as it is
                ' created; it is added only in showData on the first request.
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()
            End With

            repo.Connect(thisConn.m_stateForEsCore3, "", "")
            ' GetAdmin returns a comma-separated list; wrapping both sides in commas makes
            ' matching exact, e.g. strAdmin "ann,bob" gives ",ann,bob," which contains ",bob," but
            ' not ",bo,".
            strAdmin = repo.GetAdmin(ViewState("deptId"))
            If strAdmin <> "" Then
                For i = 0 To grd.Items.Count - 1
                    ' The value compared is the label in the hidden second cell; the checkbox sits
                    ' in the first cell.
                    name = CType(CType(grd.Items(i).Cells(1).Controls(1), System.Web.UI.WebControls.Label).Text, String)
                    If InStr("," & strAdmin & ",", "," & name & ",") > 0 Then
                        CType((grd.Items(i).Cells(0).Controls(1)), CheckBox).Checked = True
                    End If
                Next i
            End If

        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            users = Nothing
            dept = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs for the header too, so the second column is hidden throughout while the checkbox column
    ''' is fixed at 40.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        e.Item.Cells(1).Style.Add("display", "none")
        e.Item.Cells(0).Width = Unit.Parse("40")
    End Sub


    ''' <summary>
    ''' Grid items are rebuilt from ViewState on postback, so the ticks read here are those posted
    ''' by the user.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim i As Integer
        Dim strAdmin As String
        Dim strNohidden As String
        Dim chk As CheckBox
        strAdmin = ""
        Dim dept As New ESDept
        Dim repo As New ESDeptRepo
        Try
            repo.Connect(thisConn.m_stateForEsCore3, "", "")
            For i = 0 To grd.Items.Count - 1
                strNohidden = CType(CType(grd.Items(i).Cells(1).Controls(1), System.Web.UI.WebControls.Label).Text, String)
                chk = New CheckBox
                chk = CType(grd.Items(i).Cells(0).Controls(1), System.Web.UI.WebControls.CheckBox)
                If chk.Checked Then
                    ' Each ticked row appends ",value", e.g. ",ann,bob", in the same format
                    ' GetAdmin's result is matched against.
                    strAdmin = strAdmin & "," & strNohidden
                End If

            Next i

            ' Mid from position 2 drops the leading comma, giving "ann,bob"; with nothing ticked
            ' it yields "", which is passed to SetAdmin as the new admin list.
            strAdmin = Mid(strAdmin, 2)

            If Not repo.SetAdmin(strAdmin, ViewState("deptId")) Then
                errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                Exit Sub
            End If
            ' Save and cancel make the same parent call, which takes no argument.
            Response.Write("<script type='text/javascript' language='javascript'>window.parent.AfterDeptAdmin();</script>")

        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Exit Sub
        Finally
            dept = Nothing
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Write("<script type='text/javascript' language='javascript'>window.parent.AfterDeptAdmin();</script>")
    End Sub
End Class
End Namespace
