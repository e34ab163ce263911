' Logs a user in from a posted form and answers with a JSON result. If the session already holds a
' connection for the same login name and for the same or an unspecified database, it only counts
' one more use and reports success. Otherwise it logs out any existing session and builds a fresh
' connection through submit. submit fills a connection request, asks ESUserConnRepo for the
' initial state, stores that state on thisConn and finishes with ESVbPub.AfterLoginOnUI. Errors
' found along the way go through doError, which sets the two fields the final reply is built from.
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10
Partial Class RequestUrl_customLogin
    Inherits ESBasePage

    ''' <summary>
    ''' Set only by doError; Page_Load turns them into the isOk and errMsg values of the reply.
    ''' </summary>
    Private mbHasError As Boolean = False
    Private msErrorDesc As String = ""

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sUID As String = ""
        Dim sPwd As String = ""
        Dim sDB As String = ""
        Dim sOP As String = ""
        Dim sServer As String = ""

        ' Login name and database are read first because the session reuse test below needs them.
        If Request.Form("uLogin") IsNot Nothing Then
            sUID = Request.Form("uLogin")
        End If

        If Request.Form("uDB") IsNot Nothing Then
            sDB = Request.Form("uDB")
        End If

        If IsPostBack = True Then
            Exit Sub
        End If

        Dim ajaxResult As New Hashtable
        Dim sResponse As String = "{isOk:false,errNum:-2,errMsg:'error'}"
        If Session("conn") IsNot Nothing Then
            thisConn = CType(Session("conn"), connInfo)
            ' The comparison is case-insensitive, and an empty uDB matches any database; a repeat
            ' call for the same user only raises connCount and returns isOk true without checking
            ' a password.
            If sUID.ToLower = thisConn.UserLoginName.ToLower Then
                If sDB = "" OrElse sDB.ToLower = thisConn.m_stateForEsCore3.db.ToLower Then
                    thisConn.connCount = thisConn.connCount + 1
                    Session("conn") = thisConn
                    ajaxResult.Add("isOk", True)
                    sResponse = JsonTools.toJson(ajaxResult, False)
                    Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
                    Response.Write(sResponse)
                    Response.Flush()
                    Response.End()
                    Response.Close()
                    Exit Sub
                End If
            End If
            ' A session belonging to another user or database is logged out before a new login is
            ' attempted.
            ESVbPub.logout(Me)
            thisConn = Nothing
        End If

        ' The level defaults to High; non-numeric values are ignored, and any number other than
        ' None or High falls back to High.
        Dim iVerify As Integer = CESEnum_UserVerifyLevel.High
        If Request.Form("uVerify") IsNot Nothing AndAlso IsNumeric(Request.Form("uVerify")) Then
            iVerify = CInt(Request.Form("uVerify"))
        End If

        If iVerify <> CESEnum_UserVerifyLevel.None And iVerify <> CESEnum_UserVerifyLevel.High Then
            iVerify = CESEnum_UserVerifyLevel.High
        End If

        If Request.Form("uPwd") IsNot Nothing Then
            sPwd = Request.Form("uPwd")
        End If

        If Request.Form("uOp") IsNot Nothing Then
            sOP = Request.Form("uOp")
        End If

        sServer = WebPubFunc.GetSettings("Server", "")
        If mbHasError = False Then
            Dim sLoginAddtional As String = ""
            ' When extra login input is posted, CACheck.GetAddtionalInput turns it into the value
            ' passed to submit; otherwise it stays empty.
            If Request.Form("uLoginAddtional") IsNot Nothing Then
                Dim oCAcheck As New CACheck
                sLoginAddtional = oCAcheck.GetAddtionalInput(Request.Form("uLoginAddtional"))
            End If
            submit(sUID, sPwd, iVerify, sServer, sDB, sOP, sLoginAddtional)
        End If

        ajaxResult.Add("isOk", Not mbHasError)
        If mbHasError Then
            ' Falls back to the generic message S00023 if no description was set; this page's
            ' reply never carries errNum.
            If msErrorDesc Is Nothing Then
                msErrorDesc = mRm.GetString("S00023")
            End If
            ajaxResult.Add("errMsg", msErrorDesc)
        End If 'mbHasError

        sResponse = JsonTools.toJson(ajaxResult, False)
        Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
        Response.Write(sResponse)
        Response.Flush()
        Response.End()
        Response.Close()

    End Sub

    Private Sub submit(ByVal sUid As String, ByVal sPwd As String, ByVal iVerify As Integer,
                       Optional ByVal sServer As String = "",
                       Optional ByVal sDB As String = "",
                       Optional ByVal sOP As String = "",
                       Optional ByVal loginAddtional As String = "")

        Dim thisState As CESTypeConnState = Nothing

        If Session("conn") IsNot Nothing Then
            ESVbPub.logout(Me)
        End If

        If sUid = "" Then
            doError(mRm.GetString("S00603"))
            Exit Sub
        End If


        Try

            ' Maps the posted level to the repository's level: 0 gives 2, while 1 and any other
            ' value give 1.
            Dim verifyLevel As Integer = 1
            If iVerify = 0 Then verifyLevel = 2
            If iVerify = 1 Then verifyLevel = 1
            Dim oReConn As New ESUserConnRepo, reConn As CESTypeConnApplyInfo = Nothing,
                connRet As CESTypeConnRet = Nothing, connState As CESTypeConnState = Nothing
            reConn.AppNo = CESEnum_AppNo.ES
            reConn.changePwd = False
            reConn.db = sDB
            reConn.errTimes = 0
            reConn.hostname = Request.UserHostName
            reConn.ipAddr = publicCls.GetIp(Request.UserHostAddress, reConn.hostname)
            reConn.loginAddtional = loginAddtional
            reConn.loginName = sUid
            reConn.loginType = CESEnum_LoginType.rmbStringLogin
            reConn.mustUpgrade = False
            reConn.newPwd = ""
            reConn.noAuthFromCmd = False
            reConn.openId = ""
            ' Port comes from the Port setting with 7777 as default; server is the Server setting
            ' read in Page_Load.
            reConn.port = WebPubFunc.GetSettings("Port", "7777")
            reConn.pwd = sPwd
            reConn.server = sServer
            reConn.uidMatchedByFp = 0
            reConn.userVerifyLevel = verifyLevel
            reConn.verCode = ""
            ' GetInitConn fills connRet and thisState; on failure the repository's own description
            ' is appended to S00023.
            If Not oReConn.GetInitConn(reConn, connRet, thisState) Then
                doError(mRm.GetString("S00023") & oReConn.ErrDescription)
                Exit Sub
            End If
            thisState.isWeb = True

            thisConn.loginType = CESEnum_LoginType.rmbStringLogin

            thisConn.loginAppName = sDB
            thisConn.m_stateForEsCore3 = thisState
            thisConn.clnVersion = thisState.clientInfo.version
            ' When an expired password is reported, the new state is already stored on thisConn,
            ' but AfterLoginOnUI is not reached.
            If connRet.pwdExpired Then
                doError(mRm.GetString("S00023") & mRm.GetString("S00289"))
                Exit Sub
            End If
        Catch ex As Exception
            ' Exceptions are reported through errWindow.errDebug with code -229, and the method
            ' returns before AfterLoginOnUI.
            errWindow.errDebug(Me, -229, ex.Message & ex.Source & ex.StackTrace, True)
            Exit Sub
        End Try

        ' The second argument is True only when uOp is exactly 'login'; the chart folder path is
        ' passed with a trailing backslash.
        ESVbPub.AfterLoginOnUI(thisConn, sOP = "login", Me, Page.Server.MapPath("../chart") + "\")

    End Sub


    ''' <summary>
    ''' Records an error for the reply; an empty argument selects the generic message S00023.
    ''' </summary>
    Public Sub doError(Optional ByVal sError As String = "")
        mbHasError = True
        If sError = "" Then
            msErrorDesc = mRm.GetString("S00023")
        Else
            msErrorDesc = sError
        End If

    End Sub

End Class
End Namespace
