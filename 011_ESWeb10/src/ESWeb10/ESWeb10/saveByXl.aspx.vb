' At Init, picks up the session's bookDatas hashtable. On first load, requires a logged-in session
' and puts the user id and session id into hidden fields before data binding.
Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_saveByXl
    Inherits ESBasePage

    Private thisBookData As BookData
    Private mhBookDatas As Hashtable

    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' When the session has no bookDatas, mhBookDatas stays Nothing.
        If Not Session("bookDatas") Is Nothing Then
            mhBookDatas = Session("bookDatas")
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            '判断登录
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Page.DataBind()
                ' Stopping here prevents the reads from thisConn below when the login has timed
                ' out.
                Exit Sub  '当没有登录或者登录超时的时候，用户不能访问到此页面 P100219-005解决此页面空指针异常
            End If

            txtUserId.Value = thisConn.m_stateForEsCore3.loginInfo.userId
            txtConnId.Value = thisConn.m_stateForEsCore3.loginInfo.sesId

            Page.DataBind()
        End If
    End Sub
End Class
End Namespace
