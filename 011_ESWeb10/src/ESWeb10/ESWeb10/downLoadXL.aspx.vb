' Shows the download page, and on first load with a database session it first clears old files
' from the chart folder. Without a session it shows the error window and binds, and nothing is
' deleted.
Imports ESCore.DataAccess
Namespace ESWeb10.ESWeb10
Public Class Appfunc_downLoadXL
    Inherits ESBasePage

    Protected Sub Page_Init1(sender As Object, e As EventArgs) Handles Me.Init
    End Sub
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        REM 2014-5-6 数据库关闭后，报表可以正常显示，但选择必要字段项后，点击检索按钮，则出错（错误代码：-20000），该错误由LoktModOpen函数抛出，该函数的具体错误为-20000。
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, CStr(3859), mRm.GetString("S00272"), True)
            Me.Page.DataBind()
            Return
        End If

        REM end 

        REM 全部请求被转发到了chart文件夹(里面创建session文件保存之，并以session来命名)
        If Not IsPostBack Then
            ' The path "../chart" is mapped relative to this page, and clearing runs only on the
            ' first request, not on postbacks.
            PubWeb.DeleteOldFileInDir(Server.MapPath("../chart"))

            Me.Page.DataBind()
        End If
    End Sub

End Class
End Namespace
