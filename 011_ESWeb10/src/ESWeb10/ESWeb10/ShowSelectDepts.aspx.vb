' Lists the departments in a grid with a checkbox on each row so several can be picked, with the
' departments already named in the Ids query string checked at the start. On the first request
' Page_Load reads Ids, Nms and row and keeps row in hidRow. It then lets GetDepts build and bind
' the grid, and registers a startup script that passes Ids to the client function SetDeptNames.
' GetDepts builds the grid only while the grid has no items.
Imports ESBasic
Imports ESCore3
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data
Imports System.Text.RegularExpressions

Namespace ESWeb10.ESWeb10
Public Class ShowSelectDepts
    Inherits ESBasePage
    ''' <summary>
    ''' Cell positions in each grid row are checkbox, department id and department name, matching
    ''' the column order of the table built in GetDepts.
    ''' </summary>
    Private Enum enumGrdCol
        col_check = 0
        col_id = 1
        col_name = 2
    End Enum

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not mRm Is Nothing Then
            Page.DataBind()
        End If
        Dim sRowValue, Ids, Nms, sRow As String
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Page.DataBind()
            Exit Sub
        End If

        If Not Page.IsPostBack Then
            If Not Request.QueryString("Ids") = "" Then
                Ids = Request.QueryString("Ids")
            Else
                Ids = ""
            End If
            If Not Request.QueryString("Nms") = "" Then
                Nms = Server.UrlDecode(Request.QueryString("Nms"))
            Else
                Nms = ""
            End If
            If Not Request.QueryString("row") = "" Then
                ' A row value that is numerically zero, such as "00", is stored as "0"; any other
                ' value is kept as given.
                sRow = IIf(Request.QueryString("row") = 0, "0", Request.QueryString("row"))
            Else
                sRow = ""
            End If
            hidRow.Value = sRow
            sRowValue = hidRow.Value
            GetDepts(Ids, Nms)
            Dim t As String
            t = ""
            t = "<script type='text/javascript' language='javascript'>"
            ' Ids is JavaScript-string-encoded so that quotes or backslashes in it cannot end the
            ' script literal early.
            t += "SetDeptNames('" & System.Web.HttpUtility.JavaScriptStringEncode(Ids) & "');"
            t += "</script>"
            ClientScript.RegisterStartupScript(Me.GetType, "sScript", t)
        End If

    End Sub

#Region "功能函数"
    '根据部门ID数组取部门名称
    Private Sub GetDepts(ByVal sDeptIds As String, ByVal sDeptNames As String)
        If grdDepts.Items.Count > 0 Then Exit Sub

        Dim repo As New ESDeptRepo
        Dim depts As ESDepts
        Dim ARdr As DataRow
        Dim ATbl As DataTable
        Dim dv As DataView
        Dim i As Integer
        Dim chk As CheckBox
        Try
            With repo
                .Connect(thisConn.m_stateForEsCore3, "", "")
                ' On a repository error the grid is left unbound and only the page bindings run;
                ' an empty department list also leaves the grid empty.
                depts = repo.GetList(-1, "")
                If repo.ErrNumber <> 0 Then
                    depts = Nothing
                    Page.DataBind()
                Else
                    If depts.Count = 0 Then Exit Sub
                    ATbl = New DataTable
                    With ATbl
                        ' Column 0 receives no data; each of its cells later gets a CheckBox, so
                        ' the column holds only the selection state.
                        .Columns.Add(New DataColumn(mRm.GetString("S00426"), GetType(System.String))) '全选
                        .Columns.Add(New DataColumn("id", GetType(System.String)))
                        .Columns.Add(New DataColumn(mRm.GetString("S00328"), GetType(System.String)))
                        For i = 0 To depts.Count - 1
                            ARdr = ATbl.NewRow
                            ARdr(1) = depts.Item(i).Id
                            ARdr(2) = depts.Item(i).Name
                            ATbl.Rows.Add(ARdr)
                        Next
                    End With
                    dv = New DataView(ATbl)
                    With grdDepts
                        .DataSource = dv
                        .CellPadding = 3
                        .CellSpacing = 0
                        .DataBind()
                    End With
                    For i = 0 To grdDepts.Items.Count - 1
                        With grdDepts.Items(i)
                            .Cells(CType(enumGrdCol.col_check, Integer)).Width = Unit.Parse("40")
                            .Cells(CType(enumGrdCol.col_name, Integer)).Width = Unit.Parse("400")

                            chk = New CheckBox
                            ' The checkbox is the first control in the cell, which is why
                            ' Controls(0) below reaches it; a click on the cell calls the client
                            ' function GetDeptNames.
                            .Cells(CType(enumGrdCol.col_check, Integer)).Controls.Add(chk)
                            .Cells(CType(enumGrdCol.col_check, Integer)).Attributes.Add("onclick", "javascript:GetDeptNames()")
                            ' A row starts checked when its id text occurs as a whole entry in the Ids list
                            ' from the query string. With empty Ids no row is checked.
                            If Regex.IsMatch(sDeptIds, "(^|[^0-9A-Za-z])" & Regex.Escape(.Cells(CType(enumGrdCol.col_id, Integer)).Text) & "($|[^0-9A-Za-z])") Then
                                CType(.Cells(CType(enumGrdCol.col_check, Integer)).Controls(0), CheckBox).Checked = True
                            End If
                        End With
                    Next i
                End If
            End With
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            depts = Nothing
        End Try
    End Sub
#End Region
End Class
End Namespace
