' Edits which designers may use one report template and with which rights. On first load, the
' template id and name come from the query string into ViewState, and the template's ACL is read
' by name. Every designer visible to the logged-in user's department and organisation becomes a
' grid row, with checkboxes pre-set from the matching ACL entry. OK rebuilds the ACL from the
' read, rewrite and map checkboxes and refuses to save unless some row has all three, then stores
' it and asks the parent window to close the dialog. Cancel only closes it.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports ESCore3

Namespace ESWeb10.ESWeb10
Public Class sysTmpDesigner
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Me.IsPostBack Then
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, Me.mRm.GetString("S00272"), True)
                Exit Sub
            End If
            If Not mRm Is Nothing Then Me.Page.DataBind()
            InitData()
            showData()
        End If
    End Sub

    ''' <summary>
    ''' Cell positions of the grid: the hidden user id, the designer name, then the design, read,
    ''' rewrite and map checkboxes in cells 2 to 5. btnOk_Click reads cells through these values.
    ''' </summary>
    Private Enum grd_col
        col_id
        col_dgn
        col_d
        col_r
        col_w
        col_map
    End Enum

    ''' <summary>
    ''' Missing parameters become empty strings, so later ViewState reads never yield Nothing.
    ''' rtName is URL-decoded because it is the key used to look up the template.
    ''' </summary>
    Private Sub InitData()
        If Not Request.QueryString("rtId") Is Nothing Then
            Me.ViewState("rtId") = Request.QueryString("rtId")
        Else
            Me.ViewState("rtId") = ""
        End If

        If Not Request.QueryString("rtName") Is Nothing Then
            Me.ViewState("rtName") = Server.UrlDecode(Request.QueryString("rtName"))
        Else
            Me.ViewState("rtName") = ""
        End If
    End Sub

    '--------------------------------------------------------------------------------
    '   function :  根据用户的选择的Tag获得相应的属性信息
    '   input    :  rtId:报表编号;rtName:报表名称
    '   output   :  none
    '----------------------------------------------------------------------------
    Private Sub showData()
        Dim oRsm As New cTmp
        Dim oRtm As New cTmpRepo
        Dim oUns As New ESUsers
        Dim oUnR As New ESUserRepo
        Dim oRow As DataRow
        Dim oDt As DataTable
        Dim oDv As DataView

        Dim oItem As ListItem
        Dim i As Integer
        Dim j As Integer

        Dim aUser As ESUser

        Dim fullName As String

        oDt = New DataTable
        Try
            oRtm.Connect(thisConn.m_stateForEsCore3, "", "")
            ' The template's ACL is fetched by name, not by rtId, and oRsm.DesignAcl is used below
            ' to pre-tick the boxes.
            Call oRtm.GetDesigners(oRsm, Me.ViewState("rtName"))
            '加入报表名称
            oItem = New ListItem
            oItem.Value = Me.ViewState("rtId")
            oItem.Text = Me.ViewState("rtName")
            selTmpName.Items.Add(oItem)

            '加入所有人员
            oUnR.Connect(thisConn.m_stateForEsCore3, "", "")
            ' The current user's record supplies the DeptId and OrgId that scope the designer
            ' list.
            aUser = oUnR.GetOne(thisConn.m_stateForEsCore3.loginInfo.userId, Nothing, False, False, False, False, Nothing)
            oUns = oUnR.GetAllDesigner(thisConn.m_stateForEsCore3.loginInfo.userId, aUser.DeptId, aUser.OrgId)

            With oDt
                .Columns.Add(New DataColumn("userId", GetType(System.String)))
                .Columns.Add(New DataColumn("dgn", GetType(System.String)))
            End With
            If oUns.Count > 0 Then
                For i = 0 To oUns.Count - 1
                    With oUns.Item(i)
                        fullName = .Name
                        oRow = oDt.NewRow
                        oRow.Item(0) = .Id
                        oRow.Item(1) = fullName
                        oDt.Rows.Add(oRow)
                    End With
                Next
            End If

            oDv = New DataView(oDt)
            With grd
                .Width = Unit.Parse("100%")
                .CellPadding = 0
                .CellSpacing = 0
                .HeaderStyle.BackColor = Color.FromName("#c9d7e4")
                .HeaderStyle.Height = Unit.Parse("24px")
                .DataSource = oDv
                ' The handler is attached before DataBind, so every created item, the header
                ' included, gets its cell scripts and widths.
                AddHandler grd.ItemDataBound, AddressOf grid_itemDataBound
                .DataBind()
            End With

            ' Grid rows are paired with oUns by position, which holds because the DataView is
            ' unsorted and built from oUns in order. ACL entries are matched by designer name, not
            ' id, and the first match wins. Rows with no entry keep their default checkbox state.
            For i = 0 To grd.Items.Count - 1
                For j = 0 To oRsm.DesignAcl.Count - 1
                    If oUns.Item(i).Name = oRsm.DesignAcl.Item(j).DesignerName Then
                        With oRsm.DesignAcl.Item(j)
                            CType(grd.Items(i).Cells(2).Controls(1), CheckBox).Checked = .Dgn
                            CType(grd.Items(i).Cells(3).Controls(1), CheckBox).Checked = .Qry
                            CType(grd.Items(i).Cells(4).Controls(1), CheckBox).Checked = .Rewrite
                            CType(grd.Items(i).Cells(5).Controls(1), CheckBox).Checked = .Map
                        End With
                        Exit For
                    End If
                Next
            Next

        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception carrying the original's full text,
            ' stack trace included.
            Throw New Exception(ex.ToString)
        Finally
            oRsm = Nothing
            oUns = Nothing
        End Try
    End Sub

    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim i As Integer

        ' ItemIndex is -1 for the header, so the scripts receive a 1-based row number, with 0 for
        ' the header. The design cell calls setChk, while the read, rewrite and map cells pass
        ' their own cell index to setchkDgnChk.
        e.Item.Cells(0).Style.Add("display", "none") 'ID欄要,但被隐藏
        e.Item.Cells(2).Attributes.Add("onclick", "setChk(" & e.Item.ItemIndex + 1 & ")")
        e.Item.Cells(3).Attributes.Add("onclick", "setchkDgnChk(" & e.Item.ItemIndex + 1 & "," & 3 & ")")
        e.Item.Cells(4).Attributes.Add("onclick", "setchkDgnChk(" & e.Item.ItemIndex + 1 & "," & 4 & ")")
        e.Item.Cells(5).Attributes.Add("onclick", "setchkDgnChk(" & e.Item.ItemIndex + 1 & "," & 5 & ")")
        For i = 2 To 5
            e.Item.Cells(i).Width = Unit.Parse("90")
        Next
    End Sub

    '--------------------------------------------------------------------------------
    '   function :  保存选择设置完报表属性确定按钮的单击事件
    '   input    :  
    '   output   :  none
    '----------------------------------------------------------------------------
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' Any runtime error in this handler jumps to ErrHandler and is reported through
        ' errWindow.errDebug.
        On Error GoTo ErrHandler
        Dim qry As Boolean
        Dim upd As Boolean
        Dim map As Boolean
        Dim i As Integer
        Dim col As Integer
        Dim oRsm As New cTmp
        Dim oRtm As New cTmpRepo
        Dim oAcl As cBODesignAci

        oRtm.Connect(thisConn.m_stateForEsCore3, "", "")

        ' The template is reloaded by name and its ACL emptied, so the saved list holds only the
        ' rows ticked in this post.
        oRsm = oRtm.GetOneByName(Me.ViewState("rtName"), False)
        oRsm.DesignAcl.Clear()
        col = 0
        For i = 0 To grd.Items.Count - 1
            qry = CType(grd.Items(i).Cells(grd_col.col_r).Controls(1), CheckBox).Checked
            upd = CType(grd.Items(i).Cells(grd_col.col_w).Controls(1), CheckBox).Checked
            map = CType(grd.Items(i).Cells(grd_col.col_map).Controls(1), CheckBox).Checked
            ' Rows with none of read, rewrite or map ticked get no ACL entry; the design checkbox
            ' itself is never read here.
            If qry Or upd Or map Then
                oAcl = New cBODesignAci
                With oAcl
                    .DesignerName = CType(grd.Items(i).Cells(grd_col.col_dgn).Controls(1), Label).Text
                    .DesignerId = CType(grd.Items(i).Cells(grd_col.col_id).Controls(1), Label).Text
                    .Qry = qry
                    .Rewrite = upd
                    .Map = map
                    ' The design right is derived: it is true only when read, rewrite and map are
                    ' all ticked. For example, read and rewrite without map gives Dgn False and
                    ' adds 0 to col.
                    .Dgn = IIf(((qry) And (upd) And (map)) = False, False, True)
                    col = col + IIf(.Dgn = True, 1, 0)
                End With
                Call oRsm.DesignAcl.Add(oAcl)
            End If
        Next
        ' col counts the rows with full rights; when it is 0, an alert is shown and nothing is
        ' saved.
        If col = 0 Then
            Call errWindow.innerScript(Me, "alert('" + Me.mRm.GetString("S01033") + "');", "JavaScript", "showMsgClientScript", True, 0)
            grd.HeaderStyle.BackColor = Color.FromName("#c9d7e4")
        Else
            ' On a failed save, the repository error number is reported minus vbObjectError. On
            ' success, the parent page's closeAcl script ends the dialog.
            If Not oRtm.SetDesigners(oRsm) Then
                '*错误处理
                Call errWindow.errDebug(Me, oRtm.ErrNumber - vbObjectError, oRtm.ErrDescription, True)
            Else
                Response.Write("<script type='text/javascript' language='javascript'>window.parent.closeAcl();</script>")
            End If
        End If
        Exit Sub
ErrHandler:
        Call errWindow.errDebug(Me, Err.Number, Err.Description, True)
    End Sub

    ''' <summary>
    ''' Closes the dialog without touching the template's ACL.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Write("<script type='text/javascript' language='javascript'>window.parent.closeAcl();</script>")
    End Sub

    Protected Sub grd_SelectedIndexChanged(sender As Object, e As EventArgs) Handles grd.SelectedIndexChanged

    End Sub
End Class
End Namespace
