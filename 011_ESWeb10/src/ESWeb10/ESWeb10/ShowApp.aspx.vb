' Lists the application database names returned by the repository in a grid and re-logs the
' current user into the one chosen. On first load the grid is built from a comma-separated list
' and styled from the session's grid style; on postback only that style is reapplied. The OK
' handler reads the chosen name from the hidden field selApp and rejects an empty value or the
' database already in use. Otherwise it logs out and logs in again with the same user name, server
' and the password kept in Session("ChangeAppPwd"). A successful login replaces the connection
' state in thisConn, sends the top window to the main frameset and may store user and database in
' cookies.
Option Explicit On
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ESWeb10.ESWeb10
Public Class ShowApp
    Inherits ESBasePage
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents tab2 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divApp As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents grd As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblMsg As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnOk As System.Web.UI.WebControls.Button
    Protected WithEvents selApp As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Grid style copied from Session("GridStyleStructure") on each load; both BuiltGrid and
    ''' grid_itemDataBound read it, so it must be set before either runs.
    ''' </summary>
    Dim thisstyle As inc.styleInfo

#Region " Web Form Designer 生成的代码 "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a session connection the page shows error 3859 and only data-binds, so no grid
        ' is built and the button text is never set.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Page.DataBind()
            Exit Sub
        End If
        thisstyle = Session("GridStyleStructure")
        If Not Me.IsPostBack Then
            Me.BuiltGrid()
        Else
            ' No data binding happens on postback, so only the style is reapplied here and the
            ' ItemDataBound handler is not attached.
            publicCls.DataStyleSet(grd, thisstyle)
        End If
        btnOk.Text = mRm.GetString("S00098")
    End Sub
    ''' <summary>
    ''' Builds a one-column table "app" from GetAllAppDb and binds it to the grid through a
    ''' DataView; for example "a,b,c" gives three rows a, b and c. A null or empty list leaves the
    ''' grid unbound, and the Finally block still runs on that early exit.
    ''' </summary>
    Private Sub BuiltGrid()
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim i As Integer
        With dt
            .Columns.Add(New DataColumn("app", GetType(String)))
        End With
        Try
            Dim sDbs As String
            Dim sdb As New ESApplicationRepo
            sdb.Connect(thisConn.m_stateForEsCore3, "", "")
            sDbs = sdb.GetAllAppDb()
            If String.IsNullOrEmpty(sDbs) Then
                Exit Sub
            End If
            ' Split keeps empty entries, so "a,,b" produces a blank row between a and b.
            Dim sApps() As String = sDbs.Split(",")
            For i = 0 To sApps.Length - 1
                dr = dt.NewRow
                dr(0) = sApps(i)
                dt.Rows.Add(dr)
            Next


            Dim dv As DataView
            dv = New DataView(dt)
            With grd
                publicCls.DataStyleSet(grd, thisstyle)
                .CellPadding = 0
                .CellSpacing = 0
                .Width = System.Web.UI.WebControls.Unit.Parse("98%")
                .DataSource = dv
                ' Attached before DataBind so that every item, header included, is styled as it is
                ' bound; this happens only on first load.
                AddHandler .ItemDataBound, AddressOf Me.grid_itemDataBound
                .DataBind()
            End With
            ' Alternating colours are set after binding, so they override any back colour set
            ' during binding; data rows 0, 1, 2 get turnColor1, turnColor2, turnColor1.
            If thisstyle.turnflag = "1" Then
                Dim cnt As Integer = grd.Items.Count
                For i = 0 To cnt - 1
                    If i Mod 2 = 0 Then
                        grd.Items(i).BackColor = Drawing.Color.FromName(thisstyle.turnColor1)
                    Else
                        grd.Items(i).BackColor = Drawing.Color.FromName(thisstyle.turnColor2)
                    End If
                Next
            End If

        Catch ex As Exception
            ' The new exception's message is the full text of the original, stack trace included;
            ' the original is not kept as the inner exception.
            Throw New Exception(ex.ToString())
        Finally
            dt = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sets font size and colour on every cell, then on the cell's first child control when its
    ''' runtime type name is LinkButton, DataGridLinkButton or HyperLink, compared without case;
    ''' other controls and any later children are left alone.
    ''' </summary>
    Private Sub grid_itemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim i As Integer
        Dim n As Integer = e.Item.Cells.Count
        For i = 0 To n - 1
            With e.Item.Cells(i)
                .Style.Add("font-size", thisstyle.HbgFontSize.ToString())
                .Style.Add("color", thisstyle.HbgFontColor)
                If .Controls.Count > 0 Then
                    ' Or evaluates both comparisons; matching is by type name, so a subclass with
                    ' another name is not styled.
                    If String.Compare(.Controls(0).GetType().Name, "linkbutton", True) = 0 _
                        Or String.Compare(.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                        CType(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.HbgFontSize.ToString())
                        CType(.Controls(0), LinkButton).Style.Add("color", thisstyle.HbgFontColor)
                    ElseIf String.Compare(.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                        CType(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.HbgFontSize.ToString())
                        CType(.Controls(0), HyperLink).Style.Add("color", thisstyle.HbgFontColor)
                    End If
                End If
            End With
        Next
        ' Mouse-over highlighting is applied only when alternating row colours are off, so the two
        ' effects never combine.
        If thisstyle.turnflag = "1" Then
        Else
            publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
        End If
    End Sub
#End Region

    Private Sub btnOk_Click(sender As Object, e As System.EventArgs) Handles btnOk.Click
        If String.IsNullOrEmpty(selApp.Value) Then
            lblMsg.InnerText = mRm.GetString("S58512")
            Exit Sub
        End If
        ' Choosing the database already connected shows a message naming it and clears the choice
        ' without logging out.
        If selApp.Value = thisConn.m_stateForEsCore3.db Then
            lblMsg.InnerText = PubWeb.rmFunc(mRm.GetString("S58513"), selApp.Value)

            selApp.Value = ""
            Exit Sub
        End If
        Dim user As String = thisConn.UserLoginName
        Dim db As String = selApp.Value
        ' If the password was never stored in the session, Nothing is passed on as the password.
        Dim pwd As String = Session("ChangeAppPwd")
        ' All four values are read from the current connection before logout runs, so the new
        ' login targets the same user and server with only the database changed.
        Dim server As String = thisConn.m_stateForEsCore3.server

        If Not Session("conn") Is Nothing Then
            ESVbPub.logout(Me)
        End If
        Login(user, pwd, server, db)


    End Sub
    ''' <summary>
    ''' Fills a web-type connection request for the target database, with zero error count, the port
    ''' from the "Port" setting (default "7777") and the client's host name and IP, then calls
    ''' GetInitConn. On failure the error is shown and the browser goes back. On success the login
    ''' time is recorded, the new state is installed in thisConn, the home record is loaded,
    ''' post-login UI setup runs with the chart folder path, the top window is redirected and
    ''' cookies are saved.
    ''' </summary>
    Private Sub Login(ByVal sUid As String, ByVal sPwd As String, Optional ByVal server As String = "", Optional ByVal db As String = "")
        Dim iSaveErrPwdTimes As Integer = Session("iErrPwdTimes")
        Dim iLogin As New ESUserConnRepo

        Dim thisCESTypeConnApplyInfo As New CESTypeConnApplyInfo
        Dim thisCESTypeConnRet As New CESTypeConnRet
        Dim thisCESTypeConnState As New CESTypeConnState
        Dim eErrResult As CESEnum_LoginErrResult
        Dim sErrMsg As String
        Dim bIsSucceed As Boolean
        Dim sReLogin As String

        '不是通过命令行进入
        With thisCESTypeConnApplyInfo
            .AppNo = CESEnum_AppNo.ES
            .changePwd = False
            .db = db
            .errTimes = 0
            .hostname = Request.UserHostName
            .ipAddr = publicCls.GetIp(Request.UserHostAddress, .hostname)
            .loginName = sUid
            .loginType = CESEnum_LoginType.web
            .mustUpgrade = False
            .newPwd = ""
            .noAuthFromCmd = False
            .openId = ""
            .port = WebPubFunc.GetSettings("Port", "7777")
            .pwd = sPwd
            .server = server
            .uidMatchedByFp = 0
            .userVerifyLevel = 0
            .verCode = ""
        End With
        ' Success is decided only by the return value; the error text is taken from ErrDescription
        ' either way.
        bIsSucceed = iLogin.GetInitConn(thisCESTypeConnApplyInfo, thisCESTypeConnRet, thisCESTypeConnState)
        ' isWeb is set before the state is stored in thisConn below.
        thisCESTypeConnState.isWeb = True
        eErrResult = thisCESTypeConnRet.loginErrResult
        sErrMsg = iLogin.ErrDescription
        If bIsSucceed = False Then
            doError(sErrMsg)
            Exit Sub
        End If
        Dim user As New ESUserRepo
        Dim mobj As ESHome
        user.Connect(thisCESTypeConnState, "", "")
        If Not user.SetLoginTime(thisCESTypeConnState.loginInfo.userId) Then
            ' This raises with the repository's own number and description after the connection
            ' succeeded but before thisConn is changed, so the session keeps its old state.
            Err.Raise(user.ErrNumber, , user.ErrDescription)
        End If
        thisConn.loginAppName = db
        thisConn.loginType = CESEnum_LoginType.web
        ' From here on thisConn points at the new database, so the home repository below connects
        ' to it.
        thisConn.m_stateForEsCore3 = thisCESTypeConnState
        thisConn.clnVersion = thisCESTypeConnState.clientInfo.version
        Dim home As New ESHomeRepo
        home.Connect(thisConn.m_stateForEsCore3, "", "")
        mobj = home.GetOne(True)
        sReLogin = "window.top.location.href='../main/frameset.aspx'"
        ESVbPub.AfterLoginOnUI(thisConn, True, Me, MyBase.Page.Server.MapPath("~") & "\chart\")
        ' The script targets window.top so the whole frameset is replaced, not just this frame.
        errWindow.innerScript(Me, sReLogin, "JavaScript", "showMsgClientScript", False, 0)
        SaveCookie(sUid, db)
    End Sub
    ''' <summary>
    ''' The "saveLogin" setting is read as character flags. The first must be "1" for anything to be
    ''' saved; the second controls the user-name cookie and the third the database cookie, and a
    ''' missing character counts as on. So "1" saves both, "101" saves only the database, "110" only
    ''' the user name, and "0" saves nothing.
    ''' </summary>
    Public Sub SaveCookie(ByVal userLogin As String, db As String)
        Dim value As Object = Nothing
        value = WebPubFunc.GetSettings("saveLogin", "0")

        If Mid$(value, 1, 1) = "1" Then
            If Mid$(value, 2, 1) = String.Empty Or Mid$(value, 2, 1) = "1" Then
                If Request.Cookies("ESWeb") Is Nothing Then
                    Response.Cookies("ESWeb")("userName") = Server.UrlEncode(userLogin)
                    Response.Cookies("ESWeb").Expires = Date.Now.AddYears(1)
                Else
                    ' An existing cookie is rewritten only when its value is empty or, after
                    ' URL-decoding, differs from the new one; an identical value is left as is, so
                    ' its expiry is not extended.
                    If Request.Cookies("ESWeb")("userName") = Nothing OrElse Request.Cookies("ESWeb")("userName") = "" Then
                        Response.Cookies("ESWeb")("userName") = Server.UrlEncode(userLogin)
                        Response.Cookies("ESWeb").Expires = Date.Now.AddYears(1)
                    Else
                        If Not Server.UrlDecode(Request.Cookies("ESWeb")("userName")).Equals(userLogin) Then
                            Response.Cookies("ESWeb")("userName") = Server.UrlEncode(userLogin)
                            Response.Cookies("ESWeb").Expires = Date.Now.AddYears(1)
                        End If
                    End If
                End If
            End If
            If Mid$(value, 3, 1) = String.Empty Or Mid$(value, 3, 1) = "1" Then
                If Request.Cookies("ESWebdb") Is Nothing Then
                    Response.Cookies("ESWebdb")("db") = Server.UrlEncode(db)
                    Response.Cookies("ESWebdb").Expires = Date.Now.AddYears(1)
                Else
                    If Request.Cookies("ESWebdb")("db") = Nothing OrElse Request.Cookies("ESWebdb")("db") = "" Then
                        Response.Cookies("ESWebdb")("db") = Server.UrlEncode(db)
                        Response.Cookies("ESWebdb").Expires = Date.Now.AddYears(1)
                    Else
                        If Not Server.UrlDecode(Request.Cookies("ESWebdb")("db")).Equals(db) Then
                            Response.Cookies("ESWebdb")("db") = Server.UrlEncode(db)
                            Response.Cookies("ESWebdb").Expires = Date.Now.AddYears(1)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Falls back to the S00023 resource text when no message is given, shows it, then registers
    ''' script that sends the browser back one page.
    ''' </summary>
    Private Sub doError(Optional ByVal sError As String = "")
        Dim sErr As String
        If sError = "" Then
            sErr = Resources.res.S00023
        Else
            sErr = sError
        End If
        errWindow.errDebug(Me, -1, sErr, True)
        errWindow.innerScript(Me, "window.history.back();", "JavaScript", "error", False, 1)
    End Sub
End Class
End Namespace
