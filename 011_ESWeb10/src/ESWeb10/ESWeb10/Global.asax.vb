Imports System.Web
Imports System.Web.SessionState
Namespace ESWeb10.ESWeb10
Public Class [Global]
    Inherits System.Web.HttpApplication
    Dim thisConn As connInfo
#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' 在应用程序启动时引发。

        '将全局的默认颜色搬到这里
        Application("BannerBgColor") = "#607574"    '主画面bannar背景色
        Application("thBgColor") = "#c9d7e4"        '表格行头背景色，搬自WOcxCheckInOut.vbs

        Application("tdLightDesc") = "#ffffcc"      '黄色背景
        Application("waBgColor") = "#ffffff"        '不知道什么色，注明放在这里，目前只有全文检索结果在用

        Application("pageSize") = 15


        Application("WritingCssFiles") = New Hashtable()

        WebPubFunc.SetSrcVer(EsWebCore.GetReg("version"))
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' 在会话开始时引发

        Session("bookDatas") = New Hashtable()
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' 在试图建立使用的安全性时引发。
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' 在出现错误时引发

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' 在会话结束时引发。
        If Session("conn") Is Nothing Then Exit Sub
        ' Code that runs when a session ends. 
        ' Note: The Session_End event is raised only when the sessionstate mode
        ' is set to In-Process in the Web.config file. If session mode is set to StateServer 
        ' or SQLServer, the event is not raised.
        If Not (Session("conn") Is Nothing) Then
            thisConn = CType(Session("conn"), connInfo)
            Dim bookDatas As Hashtable
            If Session("bookDatas") IsNot Nothing Then
                bookDatas = CType(Session("bookDatas"), Hashtable)
                For Each obj As Object In bookDatas
                    Dim b As BookData = CType(obj.value, BookData)
                    ESVbPub.checkInBook(thisConn, b.thisBook, True)
                Next
            End If

            EsWebCore.TerminateSession(thisConn)

        End If
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' 在应用程序结束时引发。
        If Not Application("wsConn") Is Nothing Then
            DBHelper.CloseConnBeforeLogin(CType(Application("wsConn"), CESTypeConnState))
        End If
    End Sub

End Class
End Namespace
