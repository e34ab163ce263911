' Entry page for external links that checks the referring URL, reads login and operation
' parameters from the query string, and resolves the record IDs the operation needs. On first load
' it validates the referrer with GetUrl, looks up a template, work item or case through
' repositories depending on "op", writes the results and login values into hidden fields, and
' registers a script that calls GetparmsLogin once jQuery reports the document ready. Any failure
' goes through doError, which shows the message and queues a history-back script. A postback
' simply sends the browser back one page.
Imports ESCal3.ESCal3

Namespace ESWeb10.ESWeb10
Partial Public Class externalLink_preMain
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            Dim sAepUrl As String = ""
            ' GetUrl fails when there is no referrer or the referrer is not listed; the message
            ' appends whatever referrer text GetUrl left in sAepUrl.
            If GetUrl(sAepUrl) = False Then
                doError(mRm.GetString("S00023") + mRm.GetString("S00602") + vbCrLf + sAepUrl)
                Exit Sub
            End If
            Dim sLoginName As String = ""
            Dim sPWd As String = ""
            Dim sBh As String = ""
            Dim sOP As String = ""
            Dim sWiID As String = ""
            Dim sRcID As String = ""
            Dim sRepName As String = ""
            ' Verify defaults to 1 and only 0 or 1 survive: Verify=5 or Verify=abc both end as 1.
            Dim iVerify As Integer = 1
            If Not Request.QueryString.Item("login") Is Nothing Then
                sLoginName = Server.UrlDecode(Request.QueryString.Item("login").Trim)
            End If
            If Not Request.QueryString.Item("DB") Is Nothing Then
                sBh = Request.QueryString.Item("DB")
            End If
            ' A missing or empty DB parameter falls back to the "DB" setting, defaulting to
            ' "ESApp1".
            If sBh.Length = 0 Then
                sBh = WebPubFunc.GetSettings("DB", "ESApp1")
            End If
            If (Not Request.QueryString.Item("Verify") Is Nothing) Then
                If (IsNumeric(Request.QueryString.Item("Verify"))) Then
                    iVerify = Request.QueryString.Item("Verify")
                End If
            End If
            If Not (iVerify = 0) And Not (iVerify = 1) Then
                iVerify = 1
            End If
            If Not Request.QueryString.Item("pwd") Is Nothing Then
                sPWd = Request.QueryString.Item("pwd")
            End If
            If Not Request.QueryString.Item("op") Is Nothing Then
                sOP = Request.QueryString.Item("op").Trim.ToLower
            End If
            If Not Request.QueryString.Item("RepName") Is Nothing Then
                sRepName = Server.UrlDecode(Request.QueryString.Item("RepName").Trim)
            End If
            If Not Request.QueryString.Item("WiId") Is Nothing Then
                sWiID = Request.QueryString.Item("WiId")
            End If
            If Not Request.QueryString.Item("RcId") Is Nothing Then
                sRcID = Request.QueryString.Item("RcId")
            End If

            ' Stays 0 when PageSize is absent; it is used only by the "dowilist" operation.
            Dim lPageSize As Integer

            If Not Request.QueryString.Item("PageSize") Is Nothing Then
                lPageSize = Request.QueryString.Item("PageSize")
            End If

            Dim serverPubWeb As String = WebPubFunc.GetSettings("Server", "")
            ' Connection built from the Server and Port settings plus the chosen database; every
            ' repository below connects through it.
            Dim tmpConn As New connInfo
            ESVbPub.GetThisConn(tmpConn, serverPubWeb, _
            WebPubFunc.GetSettings("Port", "7777"), sBh)

            ' Each recognised operation fills the hidden ID fields it needs, and any lookup error
            ' leaves the page through doError before the login fields are written.
            If sOP = "newcase" Then
                If sRepName = "" Then
                    doError(mRm.GetString("S00599"))
                    Exit Sub
                End If
                Dim repo As New cTmpRepo
                repo.Connect(tmpConn.m_stateForEsCore3, "", "")
                Dim oTmp As cTmp
                ' Finds the template by name; the repository's error number is checked first, then
                ' a missing template gets its own message naming sRepName.
                oTmp = repo.GetOne(sRepName, CESEnum_KeyName.ES_KEYNAME_NAME, False)
                If repo.ErrNumber <> 0 Then
                    doError(repo.ErrDescription)
                    Exit Sub
                End If
                If oTmp Is Nothing Then
                    doError(PubWeb.rmFunc(mRm.GetString("S00611"), sRepName))
                    Exit Sub
                End If
                hidrtid.Value = oTmp.RtId
                oTmp = Nothing
            ElseIf sOP = "dowi" Or sOP = "readwi" Then      '对工作(处理，查看)，传入wiId
                If sWiID = "" Then
                    doError(mRm.GetString("S00600"))
                    Exit Sub
                End If

                ' Only the work-item operations switch to the session's connection when one
                ' exists; the other branches keep the connection built from settings.
                If Not Session("conn") Is Nothing Then tmpConn = Session("conn")

                Dim workItemObj As New cWorkItem
                Dim repoW As New cWorkItemRepo
                repoW.Connect(tmpConn.m_stateForEsCore3, "", "")
                workItemObj = repoW.GetOne(sWiID)
                If repoW.ErrNumber <> 0 Then
                    doError(repoW.ErrDescription)
                    workItemObj = Nothing
                    Exit Sub
                End If
                hidrcid.Value = workItemObj.RcId
                hidrtid.Value = workItemObj.RtId
                hidwiid.Value = sWiID
                workItemObj = Nothing
            ElseIf sOP = "readcase" Then    '查阅案件 这时送过来的值既有rcid也有wiid的值。目前wiid拼的是空值
                If sRcID = "" Then
                    doError(mRm.GetString("S00601"))
                    Exit Sub
                End If
                hidrcid.Value = sRcID

                Dim repoRc As New cRepCaseRepo
                Dim repCaseObj As New cRepCase
                repoRc.Connect(tmpConn.m_stateForEsCore3, "", "")
                ' CheckState both validates the case and fills repCaseObj, whose RtId is copied
                ' below.
                If Not repoRc.CheckState(sRcID, repCaseObj) Then
                    doError(repoRc.ErrDescription)
                    repCaseObj = Nothing
                    Exit Sub
                End If
                hidrtid.Value = repCaseObj.RtId     '源代码是这个为rcid，错误
            ElseIf sOP = "updatecase" Then
                If String.IsNullOrEmpty(sRcID) Then
                    doError(mRm.GetString("S00601"))
                    Exit Sub
                End If
                hidrcid.Value = sRcID

                Dim repoRc As New cRepCaseRepo
                Dim repCaseObj As New cRepCase
                repoRc.Connect(tmpConn.m_stateForEsCore3, "", "")
                If Not repoRc.CheckState(sRcID, repCaseObj) Then
                    doError(repoRc.ErrDescription)
                    Exit Sub
                End If
                ' Updating is refused when the case already carries a work item ID.
                If Not String.IsNullOrEmpty(repCaseObj.WiId) Then
                    doError(mRm.GetString("S5821"))
                    Exit Sub
                End If
                hidrtid.Value = repCaseObj.RtId     '源代码是这个为rcid，错误
            Else
                ' "login" needs no lookup; "dowilist" only stores the page size in session; an
                ' empty op and an unknown op each get their own error.
                If sOP = "login" Then
                ElseIf sOP.ToLower = "dowilist" Then
                    Session("iPageSize") = lPageSize
                Else
                    If sOP.Length = 0 Then
                        doError(mRm.GetString("S00609"))
                        Exit Sub
                    Else
                        doError(mRm.GetString("S00610") + sOP)
                        Exit Sub
                    End If
                End If
            End If

            ' Reached only after a valid operation; these hidden fields carry the login values,
            ' including the password, into the rendered page.
            hidUserLogin.Value = sLoginName
            hidPwd.Value = sPWd
            hidVerify.Value = iVerify
            hidDB.Value = sBh
            hidOP.Value = sOP

            Dim bCACheck As Boolean = False
            If Not Request.QueryString.Item("CACheck") Is Nothing Then
                ' CA checking is on only when CACheck is exactly "1".
                bCACheck = Request.QueryString.Item("CACheck") = "1"
            End If
            If bCACheck Then
                Dim ca As New CACheck
                If ca.Load(Page.Server, True) Then
                    WebPubFunc.LinkJs(Page, "../" + ca.JsFilePath)
                End If
            End If
            ' With CACheck=1 the registered script is
            ' jQuery(document).ready(function(){GetparmsLogin(true);});.
            Dim sScript As String = "jQuery(document).ready(function(){GetparmsLogin(" & _
                                    IIf(bCACheck, "true", "false") & ");});"

            errWindow.innerScript(Me, sScript, "JavaScript", "login", True, 1)

            Page.DataBind()
        Else
            Dim sScript As String = "window.history.back();"
            errWindow.innerScript(Me, sScript, "JavaScript", "back", True, 0)
        End If
    End Sub

    ' Function GetUrl
    ' *************************************************************
    ' Arguments: 
    ' sAepUrl - string. 
    ' Returns:  boolean. 
    ' ************************************************************* 
    Private Function GetUrl(ByRef sAepUrl As String) As Boolean
        ' Fills sAepUrl by reference from the referrer, so the caller can show it in its error
        ' message.
        If Not Request.UrlReferrer Is Nothing Then
            sAepUrl = Request.UrlReferrer.AbsoluteUri
        End If

        If Not sAepUrl = "" Then
            Dim bMainUrlRight As Boolean
            bMainUrlRight = False
            '判断 URL Referrer 是否合法
            If Not System.Configuration.ConfigurationManager.AppSettings("RequestMainURL") Is Nothing Then
                ' RequestMainURL is a "|"-separated list; a missing or empty setting leaves
                ' bMainUrlRight false, so the referrer is rejected.
                If System.Configuration.ConfigurationManager.AppSettings("RequestMainURL").Length > 0 Then
                    Dim confMainURLs As String
                    Dim ss As Object, i As Integer
                    confMainURLs = System.Configuration.ConfigurationManager.AppSettings("RequestMainURL")
                    ss = confMainURLs.Split("|"c)
                    ' Trims the referrer with GetURLBeforeSpecialChar, then compares it to each
                    ' listed URL ignoring case: a list "a|b" and a trimmed referrer "B" match on
                    ' the second entry.
                    sAepUrl = publicCls.GetURLBeforeSpecialChar(sAepUrl)
                    For i = 0 To UBound(ss)
                        If ss(i).ToString.ToLower() = sAepUrl.ToLower() Then
                            bMainUrlRight = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not bMainUrlRight Then    '如果不合法，直接退出
                Return False
            End If
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Falls back to the S00023 message when called with no text.
    ''' </summary>
    Private Sub doError(Optional ByVal sError As String = "")
        If sError = "" Then
            sError = mRm.GetString("S00023")
        End If
        errWindow.errDebug(Me, -1, sError, True)    '等于0时会返回上一页，所以-1
        ' Queues the history-back script under the key "error" after the error display.
        errWindow.innerScript(Me, "window.history.back();", "JavaScript", "error", False, 1)
    End Sub

End Class
End Namespace
