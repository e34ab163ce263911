' Gives admins and process admins a way to withdraw a work item, with an optional jump back into
' the main page. On first load, hidden fields receive the admin flag, the user id, whether the
' item's report case is locked, and, via ViewState, the page the user came from. Both buttons run
' Undo, which checks rights and asks cESM to withdraw the item identified by hidWiId. Only btnRedo
' then builds a main.aspx URL and injects script that sends the parent or grandparent frame there.
Namespace ESWeb10.ESWeb10
Partial Public Class ProcStateTree_
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            '对于用户控件中，必须调用 若用DataBind，必须对 mRm 判空，否则不知道为啥会异常
            If Not mRm Is Nothing Then Page.DataBind()

            ' Gives 1 for admins or process admins and 0 otherwise. Undo repeats the same rights
            ' check on the server, so this value only informs the client page.
            hidIsAdmin.Value = IIf(thisConn.m_stateForEsCore3.loginInfo.isAdmin OrElse thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin, 1, 0)
            hidUserId.Value = thisConn.m_stateForEsCore3.loginInfo.userId

            '传了undo，跳到哪？
            If Request.UrlReferrer Is Nothing Then
                ' No referrer: aepUrl stays unset.
            ElseIf Request.UrlReferrer.ToString.ToLower.Contains("appfunc/havedone.aspx") Then
                ' The referrer is compared in lower case. btnRedo later reads the stored path to
                ' pick which frame to navigate, and passes it on as aepUrl.
                ViewState("aepUrl") = "../Appfunc/haveDone.aspx"
            ElseIf Request.UrlReferrer.ToString.ToLower.Contains("appfunc/dataquery.aspx") Then
                ViewState("aepUrl") = "../Appfunc/rcFrame.aspx"
            End If

            Dim wiId As String = Request.QueryString("wiId")
            ' The lock flag takes two lookups: the work item supplies RcId, which loads the report
            ' case. If either lookup returns Nothing, hidRepLocked keeps its markup value.
            If Not String.IsNullOrEmpty(wiId) Then

                '
                '取到wi所属的rc是否锁定
                '
                Dim oWi As cWorkItem
                Dim oWiR As New cWorkItemRepo
                oWiR.Connect(thisConn.m_stateForEsCore3, "", "")
                oWi = oWiR.GetOne(wiId)
                If Not oWi Is Nothing Then
                    Dim oRc As cRepCase
                    Dim oRcR As New cRepCaseRepo
                    oRcR.Connect(thisConn.m_stateForEsCore3, "", "")
                    oRc = oRcR.GetOne(oWi.RcId)
                    If Not oRc Is Nothing Then
                        hidRepLocked.Value = IIf(oRc.Locked, 1, 0)
                    End If

                End If

            End If
        End If
    End Sub

    Private Sub btnRedo_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRedo.ServerClick
        ' Undo has already displayed any error, so a failed withdrawal just ends the click.
        Dim b As Object = Undo()
        If Not b Then
            Exit Sub
        End If

        '==跳转==
        Dim sScript As String
        ' Set only during the first load and kept across postbacks through ViewState. It is
        ' Nothing when there was no referrer or the referrer matched neither page.
        Dim tmp As String = Me.ViewState.Item("aepUrl")

        Dim wiId As String = hidWiId.Value
        Dim rcId As String = hidRcId.Value
        Dim url As String = "main.aspx?repref=" & Session("repref") & "&rcId=" & rcId & "&wiId=" & wiId & "&aepUrl=" & tmp & "&tid=" & Session("tid") & "&isReadOnly=0"
        '测试undo
        url &= "&dowi=1"
        ' The URL is escaped because it is placed inside a double-quoted JavaScript string
        ' literal.
        url = System.Web.HttpUtility.JavaScriptStringEncode(url)
        If tmp Is Nothing Then
            sScript = "window.parent.location.href=""" & url & """;"
        Else
            If tmp.ToLower.Contains("appfunc/havedone.aspx") Then
                sScript = "window.parent.location.href=""" & url & """;"
            ElseIf tmp.ToLower.Contains("appfunc/rcframe.aspx") Then
                ' Coming from the data query page, this page sits one frame level deeper, so the
                ' grandparent window is redirected instead of the parent.
                sScript = "window.parent.parent.location.href=""" & url & """;"
            End If
        End If

        errWindow.innerScript(Me, sScript, "JavaScript", "refresh", False, 0)

        '==跳转==

    End Sub

    ''' <summary>
    ''' Withdraws the item but stays on the page.
    ''' </summary>
    Private Sub btnUndo_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUndo.ServerClick
        Dim b As Object = Undo()
        If Not b Then
            Exit Sub
        End If
        '回退不用跳转
        Exit Sub

    End Sub

    Private Function Undo()

        ' Users without either admin right leave without any withdrawal or message.
        If Not thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin AndAlso Not thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
            Exit Function
        End If

        '
        '撤回
        '
        Dim oESM As New cESM
        Dim sFLi As String
        Dim sFLd As String
        oESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        Dim wiId As String = hidWiId.Value

        ' The result of NextStepsHasCom is passed into Undo as its last argument.
        Dim bHas As Boolean = oESM.NextStepsHasCom(wiId)
        If Not oESM.Undo(wiId, sFLi, sFLd, bHas) Then
            Dim sErr As String = ""
            ' A failure with ErrNumber 0 is shown as the next step having already been handled;
            ' any other failure shows cESM's own description.
            If oESM.ErrNumber = 0 Then
                sErr = "本工作项目下一步已处理，不能撤回。"
            Else
                sErr = oESM.ErrDescription
            End If
            errWindow.errDebug(Me, oESM.ErrNumber, sErr, True)
            Exit Function
        End If

        Return True

    End Function
End Class
End Namespace
