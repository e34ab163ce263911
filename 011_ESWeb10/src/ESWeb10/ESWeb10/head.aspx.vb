' Renders the header menu of the main frameset as an HTML list written into the menuHtml control.
' Without a session connection, every load shows only a home link and reports an error. With a
' connection, it builds the version text in sShowInfo, copies the login caption for binding and,
' on the first request only, runs MakeMenuHtml. MakeMenuHtml lists the user's visible banners and
' chooses the default stored in Session("bannerId"). It then appends admin, personal, help, BI and
' logout entries, each gated by rights, delegation state and settings.
Imports ESBasic
Imports ESCore.Persistent
Namespace ESWeb10.ESWeb10

Public Class Main_head
    Inherits ESBasePage

#Region "菜单数据"
    ''' <summary>
    ''' Version and licence text built by ShowVersionInfo. MakeMenuHtml reuses it as the help icon's
    ''' tooltip, so the tooltip is empty when the showVersion setting is not "1".
    ''' </summary>
    Public sShowInfo As String = String.Empty
#End Region

    ''' <summary>
    ''' Caption copied from thisConn.loginInfoForShow on each load that has a connection; it is
    ''' public so page binding can read it.
    ''' </summary>
    Public m_sLoginInfoForShow As String = ""


    ''' <summary>
    ''' List container whose whole InnerHtml is replaced by either MakeToIndexHtml or MakeMenuHtml.
    ''' </summary>
    Protected WithEvents menuHtml As System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' 页面加载事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a connection, the header offers only the home link and shows error 3859. Binding
        ' still runs when mRm is available.
        If Session.Item("conn") Is Nothing Then
            MakeToIndexHtml()
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"))

            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If

            Return
        Else
            Try
                ' showVersion defaults to "1", so the version text is built unless the setting
                ' says otherwise. It must run before MakeMenuHtml, which reads sShowInfo.
                If WebPubFunc.GetSettings("showVersion", "1") = "1" Then
                    ShowVersionInfo()
                End If
                m_sLoginInfoForShow = thisConn.loginInfoForShow
                If Not mRm Is Nothing Then
                    Me.Page.DataBind()
                End If
                ' The menu is generated only on the first request; postbacks do not rebuild it.
                If Not IsPostBack Then
                    MakeMenuHtml()
                End If

            Catch oErr As Exception
                ' Any failure reports error -52 and falls back to the home-only menu.
                errWindow.errDebug(Me, -52, oErr.Message)
                MakeToIndexHtml()
                If Not mRm Is Nothing Then
                    Me.Page.DataBind()
                End If
            End Try
        End If

    End Sub

    ''' <summary>
    ''' 获取版本相关信息
    ''' </summary>
    ''' <returns>返回版本相关信息</returns>
    Private Function ShowVersionInfo() As String
        ' The text is stored in sShowInfo as well as returned; Page_Load ignores the return value,
        ' and MakeMenuHtml reads the field. Example: feature 6 and un 0 give the lines F6 and
        ' License：Unlimited, while un 50 gives License：50.
        Dim sEdition As String = EsWebCore.GetReg("edition")
        Dim sVersion As String = EsWebCore.GetReg("version")
        Dim sFeature As String
        sFeature = String.Empty
        sFeature = "F" & thisConn.feature
        sShowInfo = m_sTitle & vbCrLf & vbCrLf
        sShowInfo = sShowInfo + "Version：" & sVersion & vbCrLf & vbCrLf
        sShowInfo = sShowInfo & sFeature & vbCrLf
        sShowInfo = sShowInfo + "License：" & IIf(thisConn.un <= 0, "Unlimited", thisConn.un)
        Return sShowInfo
    End Function


    Private Sub MakeToIndexHtml()
        ' The home link targets _parent, so following it replaces the whole frameset rather than
        ' only the header frame.
        Dim htmlBuilder As New System.Text.StringBuilder
        htmlBuilder.Append("<ul>")
        htmlBuilder.Append("<li>")
        htmlBuilder.Append(" <a class=""hide"" href=""../index.aspx"" target=""_parent"">")
        htmlBuilder.Append("     <img src=""../images/icon_home.gif""/>")
        htmlBuilder.Append(mRm.GetString("S00008"))
        htmlBuilder.Append(" </a>")
        htmlBuilder.Append("</li>")
        htmlBuilder.Append("</ul>")

        Me.menuHtml.InnerHtml = htmlBuilder.ToString

    End Sub

    Private Sub MakeMenuHtml()
        ' Entries are appended in menu order: home; banners, with the first two inline and the
        ' rest in a dropdown; system; a grouped submenu of personal entries; BI; then logout.
        Dim htmlBuilder As New System.Text.StringBuilder
        htmlBuilder.Append("<ul>")
        htmlBuilder.Append("<li>")
        htmlBuilder.Append(" <a class=""hide"" href=""../index.aspx"" target=""_parent"">")
        htmlBuilder.Append("     <img src=""../images/icon_home.gif""/>")
        htmlBuilder.Append(mRm.GetString("S00008"))
        htmlBuilder.Append(" </a>")
        htmlBuilder.Append("</li>")

        Dim oBanners As New cESBanners
        Dim oBannerMgr As New cESBannerRepo
        oBannerMgr.Connect(thisConn.m_stateForEsCore3)
        oBanners = oBannerMgr.GetAll(2, thisConn.m_stateForEsCore3.loginInfo.userId)
        If oBannerMgr.ErrNumber <> 0 Then
            errWindow.errDebug(Me, oBannerMgr.ErrNumber, oBannerMgr.ErrDescription)
        End If

        Dim bIsBannerShown As Boolean
        Dim sHiddenBanners As String = ""


        Dim userMgr As New ESUserRepo
        userMgr.Connect(thisConn.m_stateForEsCore3)
        '取到的是隐藏栏目-保留栏目，可能是"3,2,1,"，末尾有逗号分隔
        If userMgr.GetHiddenBanners(thisConn.m_stateForEsCore3.loginInfo.userId, sHiddenBanners) = False Then
            errWindow.errDebug(Me, userMgr.ErrNumber, userMgr.ErrDescription)
        End If

        Dim oHomeMgr As New ESHomeRepo
        oHomeMgr.Connect(thisConn.m_stateForEsCore3)
        Dim oHome As ESHome = oHomeMgr.GetOne(True)
        Dim bSetDeftBanner As Boolean = False
        Dim bNeedDisplayDftBanner As Boolean = True

        Dim i As Integer
        Dim nBannerCnt As Integer = 0

        For i = 0 To oBanners.Count - 1
            bIsBannerShown = False
            Dim oBanner As cESBanner = oBanners.Item(i)
            ' Built-in banners are skipped unless their BuiltInId is 4, 5 or 6. Banners that are
            ' not built in always pass this check.
            If oBanner.BuiltInId <> 4 AndAlso oBanner.BuiltInId <> 5 AndAlso oBanner.BuiltInId <> 6 AndAlso oBanner.BuiltIn Then
                Continue For
            End If

            Dim IsNfs As Object = False
            ' Banner 5 needs all of the following: no delegation, NFS and its menu enabled in the
            ' home settings, and a non-empty folder for the user. Failing any of them drops the
            ' banner entirely, so it cannot become the default either.
            If oBanner.BuiltInId = 5 Then
                If thisConn.m_stateForEsCore3.loginInfo.workAsAgent = True Then Continue For
                If oHome.NFSEnable = False Then Continue For
                If oHome.NFSMenuEnable = False Then Continue For

                Dim oFolderMgr As New NFSFolderRepo
                oFolderMgr.Connect(thisConn.m_stateForEsCore3)

                Dim sUserFolder As String = oFolderMgr.GetUserFolder(thisConn.m_stateForEsCore3.loginInfo.userId)
                If oFolderMgr.ErrNumber <> 0 Then
                    ' A folder lookup error is only shown as a client script message; the
                    ' empty-folder check below then decides whether the banner stays.
                    errWindow.innerScript(Me, oFolderMgr.ErrNumber & "," & oFolderMgr.ErrDescription, "JavaScript", "error", False)
                End If
                If sUserFolder = "" Then Continue For
                IsNfs = True
            End If

            Dim nBannerId As Integer = oBanner.BannerId
            ' The user's preferred banner becomes the session default when it is positive, not
            ' BuiltInId 4 and not in the hidden list. This test ignores bSetDeftBanner, so it
            ' overrides a fallback already chosen from an earlier banner.
            If nBannerId = thisConn.m_oUserOption.DftBanner AndAlso thisConn.m_oUserOption.DftBanner > 0 _
                AndAlso oBanner.BuiltInId <> 4 _
                AndAlso Not pubfunc.f_itemExists(oBanner.BannerId, sHiddenBanners, ",") Then
                Session.Item("bannerId") = nBannerId
                bSetDeftBanner = True
            End If

            ' Banner 4 is linked and stored with id 0, and it becomes the default only if no
            ' banner has been chosen yet.
            If oBanner.BuiltInId = 4 Then
                nBannerId = 0
                If Not bSetDeftBanner Then
                    Session.Item("bannerId") = 0
                    bSetDeftBanner = True
                End If
            End If
            ' Only banners that are not built in are matched against the hidden list. A match sets
            ' bIsBannerShown, which keeps the banner out of the menu and out of the fallback
            ' default.
            If Not oBanner.BuiltIn Then
                If pubfunc.f_itemExists(oBanner.BannerId, sHiddenBanners, ",") Then
                    bIsBannerShown = True
                End If
            End If

            '不是隐藏栏目, 且不是知识中心/Documentum/架构图 , 不是工具栏
            If Not bIsBannerShown Then
                ' Fallback default: the first banner that reaches this point. It is set before the
                ' feature check below, so it applies even when that check leaves the link out.
                If Not bSetDeftBanner Then
                    Session.Item("bannerId") = nBannerId
                    bSetDeftBanner = True
                End If

                bNeedDisplayDftBanner = True

                ' Only NFS banners and BuiltInId 6 are subject to this check; with feature below 5
                ' they are left out of the menu.
                If (Not IsNfs) AndAlso (oBanner.BuiltInId <> 6) Then
                Else
                    ''临时NFS未开放:V7版本正式发布后去掉
                    If thisConn.feature < 5 Then
                        bNeedDisplayDftBanner = False
                    End If

                End If

                If bNeedDisplayDftBanner Then
                    ' Example: with four displayed banners, the first two are inline. The third
                    ' opens the dropdown list at nBannerCnt 2, and the third and fourth go inside
                    ' it. nBannerCnt ends at 4, so the list is closed after the loop.
                    If nBannerCnt < 2 Then '分两组
                        htmlBuilder.Append("<li>")
                        If IsNfs Then
                            ' The link page depends on the banner kind: NFS, BuiltInId 6, or the
                            ' generic left_begin1.aspx. Each loads into leftFrame with the banner
                            ' id.
                            htmlBuilder.Append(" <a class=""hide"" href=""left_begin_nfs.aspx?bannerId=" & nBannerId & """ target=""leftFrame"">")
                        ElseIf oBanner.BuiltInId = 6 Then
                            htmlBuilder.Append(" <a class=""hide"" href=""left_begin_dm.aspx?bannerId=" & nBannerId & """ target=""leftFrame"">")
                        Else
                            htmlBuilder.Append(" <a class=""hide"" href=""left_begin1.aspx?bannerId=" & nBannerId & """ target=""leftFrame"">")
                        End If
                        htmlBuilder.Append("     <img src=""../images/icon_wait.gif""/>")
                        If oBanner.BuiltInId = 4 Then
                            htmlBuilder.Append(mRm.GetString("S5802"))
                        ElseIf oBanner.BuiltInId = 6 Then
                            htmlBuilder.Append(mRm.GetString("S04000"))
                        ElseIf oBanner.BuiltInId = 5 Then
                            htmlBuilder.Append(mRm.GetString("S58506"))
                        Else
                            ' Ids 4, 6 and 5 get fixed resource labels; user-named banners are
                            ' HTML-encoded.
                            htmlBuilder.Append(System.Web.HttpUtility.HtmlEncode(oBanner.BannerName))
                        End If
                        htmlBuilder.Append(" </a>")
                        htmlBuilder.Append("</li>")
                    Else
                        If nBannerCnt = 2 Then
                            htmlBuilder.Append("<li><a class=""hide moreBanner""><img src=""../images/dropdownarrow1.gif""/></a>")
                            htmlBuilder.Append(" <ul>")
                        End If
                        htmlBuilder.Append("<li>")
                        If IsNfs Then
                            htmlBuilder.Append(" <a class=""hide"" href=""left_begin_nfs.aspx?bannerId=" & nBannerId & """ target=""leftFrame"">")
                        ElseIf oBanner.BuiltInId = 6 Then
                            htmlBuilder.Append(" <a class=""hide"" href=""left_begin_dm.aspx?bannerId=" & nBannerId & """ target=""leftFrame"">")
                        Else
                            htmlBuilder.Append(" <a class=""hide"" href=""left_begin1.aspx?bannerId=" & nBannerId & """ target=""leftFrame"">")
                        End If

                        If oBanner.BuiltInId = 4 Then
                            htmlBuilder.Append(mRm.GetString("S5802"))
                        ElseIf oBanner.BuiltInId = 6 Then
                            htmlBuilder.Append(mRm.GetString("S04000"))
                        ElseIf oBanner.BuiltInId = 5 Then
                            htmlBuilder.Append(mRm.GetString("S58506"))
                        Else
                            htmlBuilder.Append(System.Web.HttpUtility.HtmlEncode(oBanner.BannerName))
                        End If
                        htmlBuilder.Append(" </a>")
                        htmlBuilder.Append("</li>")
                    End If
                    nBannerCnt = nBannerCnt + 1
                End If
            End If
            oBanner = Nothing
        Next


        ' -1 in Session("bannerId") marks that no banner qualified as default.
        If bSetDeftBanner = False Then
            Session.Item("bannerId") = -1
        End If

        If nBannerCnt > 2 Then
            htmlBuilder.Append(" </ul>")
            htmlBuilder.Append("</li>")
        End If

        If Not Session.Item("conn") Is Nothing Then
            ' The system entry appears only for administrators or department administrators
            ' working as themselves, not on behalf of another user.
            If thisConn.m_stateForEsCore3.loginInfo.isAdmin OrElse thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin Then
                If thisConn.workByReplacer = False Then

                    htmlBuilder.Append("<li>")
                    htmlBuilder.Append(" <a class=""hide"" href=""left_sys.aspx"" target=""leftFrame"">")
                    htmlBuilder.Append("     <img src=""../images/icon_own.gif""/>")
                    htmlBuilder.Append(mRm.GetString("S00488"))
                    htmlBuilder.Append(" </a>")
                    htmlBuilder.Append("</li>")
                End If
            End If
        End If

        Dim sHelp As String
        Dim bHasMore As Boolean
        ' The tooltip goes into unquoted title and alt attributes, so the text is HTML-encoded,
        ' line breaks become &#13 and spaces become &nbsp; to keep it one attribute value. CRLF is
        ' replaced before lone LF, so each CRLF yields a single &#13.
        sHelp = System.Web.HttpUtility.HtmlEncode(sShowInfo).Replace(vbCrLf, "&#13").Replace(vbLf, "&#13").Replace(" ", "&nbsp;")
        ' With two or more displayed banners, the personal entries that follow are grouped under
        ' one submenu instead of sitting on the top bar.
        bHasMore = nBannerCnt > 1

        If bHasMore Then
            htmlBuilder.Append("<li style=""width:104px;""><a class=""hide""><img src=""../images/icon_own.gif""/>" & mRm.GetString("S00458") & "</a>")
            htmlBuilder.Append(" <ul>")

        End If
        ' The log and profile entries are hidden while working on behalf of another user.
        If Not Session.Item("conn") Is Nothing AndAlso thisConn.workByReplacer = False Then
            htmlBuilder.Append("<li>")
            htmlBuilder.Append(" <a class=""hide"" href=""left_log.aspx"" target=""leftFrame"">")
            htmlBuilder.Append("     <img src=""../images/icon_note.gif""/>")
            htmlBuilder.Append(mRm.GetString("S00011"))
            htmlBuilder.Append(" </a>")
            htmlBuilder.Append("</li>")

            htmlBuilder.Append("<li>")
            htmlBuilder.Append(" <a class=""hide"" href=""left_me.aspx"" target=""leftFrame"">")
            htmlBuilder.Append("     <img src=""../images/icon_own.gif""/>")
            htmlBuilder.Append(mRm.GetString("S00012"))
            htmlBuilder.Append(" </a>")
            htmlBuilder.Append("</li>")
        End If

        htmlBuilder.Append("<li>")
        htmlBuilder.Append(" <a class=""hide"" href=""../index.aspx"" target=""_parent"">")
        htmlBuilder.Append("     <img src=""../images/icon_relogin.gif""/>")
        htmlBuilder.Append(mRm.GetString("S00013"))
        htmlBuilder.Append(" </a>")
        htmlBuilder.Append("</li>")

        ' The application switch needs three things: no delegation, the ShowDB app setting equal
        ' to "1", and ConsolidatedAccount in the home settings. Clicking it runs the page script
        ' showApp.
        If thisConn.workByReplacer = False _
            AndAlso System.Configuration.ConfigurationManager.AppSettings("ShowDB") = "1" _
            AndAlso oHome.ConsolidatedAccount Then
            htmlBuilder.Append("<li>")
            htmlBuilder.Append(" <a class=""hide"" href=""#"" onclick=""return(showApp());"">")
            htmlBuilder.Append("     <img src=""../images/icon_relogin.gif""/>")
            htmlBuilder.Append(mRm.GetString("S58510"))
            htmlBuilder.Append(" </a>")
            htmlBuilder.Append("</li>")
        End If

        htmlBuilder.Append("<li>")
        ' For culture zh-cn, help opens an external tutorial page. Other cultures open a local
        ' folder named help plus mName, containing helpframeset.htm.
        If mName = "zh-cn" Then
            htmlBuilder.Append(" <a href=""http://www.dormero.com/cn/tutorial-2015/t-01-01.html"" target=""_blank"">")
        Else
            htmlBuilder.Append(" <a href=""../help/help" & mName & "/helpframeset.htm"" target=""_blank"">")
        End If
        htmlBuilder.Append("     <img src=""../images/icon_help.gif"" title=" & sHelp & " alt=" & sHelp & "/>")
        htmlBuilder.Append(mRm.GetString("S00015"))
        htmlBuilder.Append(" </a>")
        htmlBuilder.Append("</li>")

        ' The installer link is offered only when the user agent contains MSIE; a missing user
        ' agent skips it.
        If Me.Request.UserAgent IsNot Nothing AndAlso Me.Request.UserAgent.IndexOf("MSIE") > -1 Then
            htmlBuilder.Append("     <li><a href=""../CabFiles/ESWebCab.exe""><img src=""../images/icon_own.gif""/>" + mRm.GetString("S00817") + "</a></li>")

        End If

        If bHasMore Then
            htmlBuilder.Append(" </ul>")
            htmlBuilder.Append("</li>")
        End If
        '此处添加BI相关的连接
        If thisConn.feature >= 6 Then
            ' The BI entry requires feature 6 or higher, UseBI, a non-empty BI URL and a non-empty
            ' session id. It uses only the first banner with BuiltInId 7, passes the auth token as
            ' QZToken and opens in a new window.
            Dim oHomeRepo As New ESHomeRepo
            oHomeRepo.Connect(thisConn.m_stateForEsCore3)
            Dim oHomeS As ESHome = oHomeRepo.GetOne(True)
            If oHomeS.UseBI Then
                Dim sBIUrl As String = oHomeS.GetBIUrl(thisConn.m_stateForEsCore3.server)
                If Not String.IsNullOrEmpty(sBIUrl) And Not (thisConn.m_stateForEsCore3.loginInfo.sesId = "") Then
                    For i = 0 To oBanners.Count - 1
                        Dim oBanner As cESBanner = oBanners.Item(i)
                        If oBanner.BuiltInId = 7 Then
                            htmlBuilder.Append("<li>")
                            ' TrimEnd drops trailing slashes, so a base URL with or without a
                            ' final slash joins /home/embed with exactly one slash.
                            htmlBuilder.Append(" <a class=""hide"" href=""" & sBIUrl.TrimEnd("/") & "/home/embed?QZToken=" & thisConn.m_stateForEsCore3.loginInfo.authToken & """ target=""_blank"" >")
                            htmlBuilder.Append("     <img src=""../images/chart.png""/>")
                            htmlBuilder.Append(oBanner.BannerName)
                            htmlBuilder.Append(" </a>")
                            htmlBuilder.Append("</li>")
                            Exit For
                        End If
                        oBanner = Nothing
                    Next
                End If
            End If
        End If
        htmlBuilder.Append("<li>")
        ' Logout runs the page script exitSys; the outer list is closed right after it.
        htmlBuilder.Append(" <a class=""hide"" href=""#"" onclick=""return(exitSys());"">")
        htmlBuilder.Append("     <img src=""../images/iocn_logout.gif""/>")
        htmlBuilder.Append(mRm.GetString("S00014"))
        htmlBuilder.Append(" </a>")
        htmlBuilder.Append("</li>")
        htmlBuilder.Append("</ul>")
        menuHtml.InnerHtml = htmlBuilder.ToString
    End Sub


End Class
End Namespace
