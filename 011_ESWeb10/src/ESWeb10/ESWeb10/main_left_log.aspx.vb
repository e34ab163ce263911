' Builds the left pane of the log search page. On the first request it wires two date pickers,
' sets both date boxes to today, fills the report list and queues a client call that selects the
' first tab. On every request with a session connection it rebuilds a table of users in divSub2,
' where each row calls the client function clksubtd with its index and user id. Repository errors
' are shown through errWindow.errDebug after vbObjectError is subtracted from the error number.
Option Explicit On

Imports System.Data.SqlClient
Imports CoESOakLib
Imports CLDBCommon
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
    Partial Class main_left_log
        Inherits ESBasePage

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If Not (mRm Is Nothing) Then Page.DataBind()
            If Not IsPostBack Then
                With CalendarStart
                    .Src = "../images/date.ico"
                    .Border = 0
                    .Style.Add("cursor", "pointer")
                    ' Hovering the icon hands calendarInit the ids of the date box and the icon,
                    ' so each picker writes into its own box.
                    .Attributes.Add("onmouseover", "javascript:calendarInit(""" & txtStartDate.ID & """, """ & CalendarStart.ID & """)")
                End With

                With CalendarEnd
                    .Src = "../images/date.ico"
                    .Border = 0
                    .Style.Add("cursor", "pointer")
                    .Attributes.Add("onmouseover", "javascript:calendarInit(""" & txtEndDate.ID & """, """ & CalendarEnd.ID & """)")
                End With

                Session.Item("target") = "main"
                txtStartDate.Text = Now.Date
                txtEndDate.Text = Now.Date
                setRts()
                Dim clickStr As String = "clktd('1')"
                errWindow.innerScript(Me, clickStr, "JavaScript", "showMsgClientScript", False, 1)
            End If
            If Session.Item("conn") Is Nothing Then
                Exit Sub
            End If
            ' The user table is built in code, so this runs on postbacks as well as on the first
            ' request, because controls added at run time are not recreated by the page and must
            ' be rebuilt every time.
            setTSub()
        End Sub

        Sub setTSub()
            ' Clearing first keeps repeated calls from stacking a second table into the div.
            divSub2.Controls.Clear()
            Dim tbl As New System.Web.UI.WebControls.Table
            Dim tbr As New System.Web.UI.WebControls.TableRow
            Dim tbc As New System.Web.UI.WebControls.TableCell
            With tbc
                .Text = "<img src='../images/icon_xiaji_click.gif' border='0'>" & mRm.GetString("S00041")
                .Attributes.Add("style", "COLOR: black;cursor:pointer")
                ' The header cell swaps the two panels on the client; it stays even when no users
                ' load, because the table is added to the div before the query runs.
                .Attributes.Add("onclick", "javascript:showdiv('divSub1','divSub2');")
                .Attributes.Add("background", "../images/search_bg.gif")
            End With
            tbr.Cells.Add(tbc)
            With tbl
                .ID = "tSub"
                .Rows.Add(tbr)
                .Attributes.Add("style", "BORDER: #666 1px;  WIDTH: 161px;")
                .Attributes.Add("border", "1")
                .BorderColor = System.Drawing.Color.FromName("black")
                .CellPadding = CType("0", Integer)
                .CellSpacing = CType("0", Integer)
            End With
            divSub2.Controls.Add(tbl)

            Dim usrs As New ESUsers
            Dim usr As New ESUser
            Dim us As New ESUserRepo
            us.Connect(thisConn.m_stateForEsCore3, "", "")
            usrs = us.GetList("", 0, -1, "", False, "", False, thisConn.m_stateForEsCore3.loginInfo.userId, False)
            If us.ErrNumber <> 0 Then
                errWindow.errDebug(Me, us.ErrNumber - vbObjectError, us.ErrDescription, True)
                usrs = Nothing
                Exit Sub
            End If

            If usrs.Count = 0 Then
                usrs = Nothing
                Exit Sub
            End If

            ' Cell ids follow the loop index, so two users give rows subtd0 and subtd1, and
            ' clicking the second row calls clksubtd('1', ...) with that user's id.
            For i As Integer = 0 To usrs.Count - 1
                usr = usrs.Item(i)
                tbr = New System.Web.UI.WebControls.TableRow
                tbc = New System.Web.UI.WebControls.TableCell
                Dim a As New System.Web.UI.HtmlControls.HtmlAnchor
                With a
                    .InnerText = Space(4) & usr.Name & Space(4)
                    .Attributes.Add("style", "TEXT-DECORATION: none")
                End With
                With tbc
                    .ID = "subtd" & i
                    .Controls.Add(a)
                    .Attributes.Add("onclick", "javascript:clksubtd('" & i & "','" & usr.Id & "')")
                End With
                tbr.Cells.Add(tbc)
                tbl.Rows.Add(tbr)
            Next
            usrs = Nothing
        End Sub

        Sub setRts()
            Dim mns As New cMenus
            Dim m As New cMenuRepo
            m.Connect(thisConn.m_stateForEsCore3, "", "")
            mns = m.GetAll(thisConn.m_stateForEsCore3.loginInfo.userId, 0, False, 0)
            If m.ErrNumber <> 0 Then
                errWindow.errDebug(Me, m.ErrNumber - vbObjectError, m.ErrDescription, True)
                Exit Sub
            End If

            Dim j As Integer = mns.Count
            For i As Integer = 0 To j - 1
                Dim mn As CESType_ESMenuItem = mns.Item(i)
                ' Only menu items whose type text contains T or R are offered as reports; each
                ' list entry shows the item name and posts back its id.
                If mn.ItmType.IndexOf("T") <> -1 Or mn.ItmType.IndexOf("R") <> -1 Then
                    Dim item As New System.Web.UI.WebControls.ListItem(mn.Name, mn.Id)
                    cboRptName.Items.Add(item)
                End If
                mn = Nothing
            Next
            mns = Nothing
        End Sub

    End Class
End Namespace
