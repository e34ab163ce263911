' Lets the jobs of one user, whose userId and userName come from the query string, be handed over
' to other users. On the first request InitData stores those values in ViewState and showGrid
' loads that user's items into a two-column table bound to grd, with grid_itemDataBound styling
' each row as it binds. When hidUserNames and hidUserIds hold recipients, a refreshSelf postback
' reruns showGrid, which fills every row's drop-down and switches to the second tab. btnOk then
' calls HandoverJob for each row that has a selection, and both buttons finish by calling the
' parent window's AfterDeptAdmin.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports ESCal3
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10
Public Class sysHandOverJob
    Inherits ESBasePage
    ''' <summary>
    ''' Read from Session on every request in Page_Load, so postback handlers that call showGrid or
    ''' bind rows also have the style.
    ''' </summary>
    Dim thisstyle As inc.styleInfo

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        thisstyle = Session("GridStyleStructure")

        ' Only the first request initialises; later postbacks rely on ViewState and the grid's own
        ' state unless refreshSelf rebuilds it.
        If Not IsPostBack Then
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If

            ' With no session connection an error is shown and InitData and showGrid are skipped,
            ' so the grid stays empty.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If

            InitData()
            showGrid()
        End If
    End Sub
    Private Sub InitData()
        ' Missing query values become empty strings, so later reads of ViewState never get
        ' Nothing; userName is URL-decoded, so "A%20B" becomes "A B".
        If Not Request.QueryString("userId") Is Nothing Then
            Me.ViewState("userId") = Request.QueryString("userId")
        Else
            Me.ViewState("userId") = ""
        End If

        If Not Request.QueryString("userName") Is Nothing Then
            Me.ViewState("userName") = Server.UrlDecode(Request.QueryString("userName"))
        Else
            Me.ViewState("userName") = ""
        End If

        ' The page starts on the first tab; showGrid shows the second one once recipients are
        ' known.
        tab2.Style.Add("display", "none")
        hidId.Value = Me.ViewState("userId")
        txtFromName.Text = Me.ViewState("userName")
        txtFromName.Enabled = False
        txtToName.Enabled = False

        txtDesc.Text = mRm.GetString("S00708")
        txtDesc.TextMode = System.Web.UI.WebControls.TextBoxMode.MultiLine
        txtDesc.Wrap = True


    End Sub

    Private Sub showGrid()
        Dim j As Integer
        Dim i As Integer, objEs As ESHome, objRepo As ESHomeRepo
        Dim objRtRepo As cTmpRepo, objRts As cTmps
        Dim dt As New DataTable, row As DataRow
        objRts = New cTmps : objRtRepo = New cTmpRepo
        objEs = New ESHome : objRepo = New ESHomeRepo

        With dt
            .Columns.Add(New DataColumn("tmpId", GetType(String)))
            .Columns.Add(New DataColumn("tmpName", GetType(String)))
        End With
        ' An empty txtToName means no recipients are chosen yet, which decides both the drop-down
        ' filling and the tab switch below.
        txtToName.Text = hidUserNames.Value

        Try
            objRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            objEs = objRepo.GetOne(True)
            hidOuter.Value = IIf(objEs.AllowOuter, 1, 0)

            objRtRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            objRts = objRtRepo.GetAll_HasData(Me.ViewState("userId"))
            ' On a repository error the grid is left unbound.
            If objRtRepo.ErrNumber <> 0 Then
                errWindow.errDebug(Me, objRtRepo.ErrNumber, objRtRepo.ErrDescription, True)
                Exit Sub
            End If
            For i = 0 To objRts.Count - 1
                With objRts.Item(i)
                    row = dt.NewRow
                    row(0) = .RtId
                    row(1) = .RtName
                    dt.Rows.Add(row)
                End With
            Next

            Dim dv As DataView = New DataView(dt)
            With grd
                publicCls.DataStyleSet(grd, thisstyle)

                .CellPadding = 0
                .CellSpacing = 0
                .Width = Unit.Parse("98%")
                .DataSource = dv
                ' The row handler must be attached before DataBind so that every item it creates
                ' passes through grid_itemDataBound.
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()
            End With

            Dim szName() As String, szId() As String
            Dim li As System.Web.UI.WebControls.ListItem
            ' Names and ids are paired by position: "A,B" with "1,2" gives every row a list
            ' holding A→1 and B→2. If hidUserIds has fewer entries than hidUserNames, the indexing
            ' throws and the Catch reports it.
            If Not txtToName.Text = "" Then
                szName = Split(txtToName.Text, ",")
                szId = Split(hidUserIds.Value, ",")
                For i = 0 To grd.Items.Count - 1
                    For j = 0 To UBound(szName)
                        li = New System.Web.UI.WebControls.ListItem()
                        li.Text = szName(j)
                        li.Value = szId(j)
                        ' The drop-down is the second control in the third cell of each row, and
                        ' btnOk reads it from the same position.
                        CType(grd.Items(i).Cells(2).Controls(1), DropDownList).Items.Add(li)
                    Next
                Next
            End If

            If Not txtToName.Text = "" Then
                tab1.Style.Add("display", "none")
                tab2.Style.Add("display", "")
                lblTab1.Style.Add("background-Color", "#f0f8ff")
                lblTab2.Style.Add("background-Color", "#3399cc")
            End If
            ' With no items to hand over, the tab, the department button and OK are disabled.
            If grd.Items.Count = 0 Then
                tab1.Disabled = True
                btnSelDept.Disabled = True
                btnOk.Enabled = False
            End If

            ' Alternating colours go by row index: rows 0 and 2 get turnColor1, and rows 1 and 3
            ' get turnColor2.
            If thisstyle.turnflag = "1" Then
                Dim intAmount As Integer, iLoop As Integer
                intAmount = grd.Items.Count
                For iLoop = 0 To intAmount - 1
                    If iLoop Mod 2 = 0 Then
                        grd.Items(iLoop).BackColor = Color.FromName(thisstyle.turnColor1)
                    Else
                        grd.Items(iLoop).BackColor = Color.FromName(thisstyle.turnColor2)
                    End If
                Next
            End If


        Catch ex As Exception
            ' Any failure, including a row without the expected cell or control layout, is
            ' reported with code -3001.
            errWindow.errDebug(Me, -3001, ex.Message, True)
        Finally
            objRts = Nothing
            objEs = Nothing
        End Try

    End Sub

    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        ' Cell 0 is hidden but still rendered server-side; btnOk reads its second control as the
        ' Label whose text is the first argument to HandoverJob.
        e.Item.Cells(0).Visible = False

        Dim i As Integer
        Dim cellnum As Integer = e.Item.Cells.Count
        Dim acell As TableCell

        Dim hctl As LinkButton

        For i = 0 To cellnum - 1
            acell = e.Item.Cells(i)

            acell.Style.Add("font-size", thisstyle.HbgFontSize.ToString)
            acell.Style.Add("color", thisstyle.HbgFontColor)

            If acell.Controls.Count > 0 Then
                ' Type names are compared case-insensitively so that both LinkButton and
                ' DataGridLinkButton controls get the header font settings.
                If String.Compare(acell.Controls(0).GetType().Name, "linkbutton", True) = 0 Or String.Compare(acell.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                    hctl = CType(acell.Controls(0), LinkButton)
                    hctl.Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                    hctl.Style.Add("color", thisstyle.HbgFontColor)

                ElseIf String.Compare(acell.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                    Dim hp As HyperLink
                    hp = CType(acell.Controls(0), HyperLink)
                    hp.Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                    hp.Style.Add("color", thisstyle.HbgFontColor)
                End If
            End If
        Next

        ' With alternating colours on, hover colouring is skipped so it does not overwrite the row
        ' colours set in showGrid.
        If thisstyle.turnflag = "1" Then
            'do not set back color on gridstyle
        Else
            publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
        End If

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim myIter As Integer
        Dim objESM As New cESM

        Try
            objESM.Connect(thisConn.m_stateForEsCore3, "", "")

            For myIter = 0 To grd.Items.Count - 1
                Dim ddl As New DropDownList
                ddl = CType(grd.Items(myIter).Cells(2).Controls(1), DropDownList)
                ' Rows without a selected recipient are skipped; each other row hands over with
                ' the hidden label text, the ViewState userId and the selected id.
                If ddl.SelectedItem Is Nothing Then
                Else
                    objESM.HandoverJob(CType(grd.Items(myIter).Cells(0).Controls(1), Label).Text, Me.ViewState("userId"), ddl.SelectedItem.Value)
                End If
            Next

            ' The script tells the parent window the dialog is done, the same as Cancel, but only
            ' after the loop finishes without an exception.
            Response.Write("<script type='text/javascript' language='javascript'>window.parent.AfterDeptAdmin();</script>")
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
        Finally
            objESM = Nothing
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Write("<script type='text/javascript' language='javascript'>window.parent.AfterDeptAdmin();</script>")
    End Sub

    ''' <summary>
    ''' Rebuilds the grid and its recipient lists from the current hidden-field values.
    ''' </summary>
    Private Sub refreshSelf_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles refreshSelf.Click
        showGrid()
    End Sub

End Class
End Namespace
