' Acts as a gate before a report export. On first load it requires a database session, an enabled
' exprotExlToLocal app setting and modify rights on the report type; if any of these fails, the
' page ends with an error or message. The report type id comes from session "repref" unless the t
' parameter overrides it. The s, f and kk parameters are copied into public fields for data
' binding. Page_Init1 sets localized captions on the export option checkboxes.
Imports System.Web
Imports System.Web.Security

Imports System.Configuration

Namespace ESWeb10.ESWeb10
Public Class Export
    Inherits ESBasePage

    ''' <summary>
    ''' These public fields are read by the page's binding expressions, and each one stays Nothing
    ''' when its query parameter is absent.
    ''' </summary>
    Public mRcIds As String
    Public mRtId As String  '2013-07-24，report type id
    Public mFormFlag As String
    Public mKK As String
    ''' <summary>
    ''' Stays False unless the exprotExlToLocal setting is a number other than zero.
    ''' </summary>
    Private mbCanExport As Boolean = False ' 能否导出

    Private Declare Ansi Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As Integer, ByRef lpdwProcessId As IntPtr) As IntPtr

    REM 多语化
    Protected Sub Page_Init1(sender As Object, e As EventArgs) Handles Me.Init
        chkName.Text = mRm.GetString("S00353")
        chkDate.Text = mRm.GetString("S00354")
        chkFiller.Text = mRm.GetString("S00355")
        chkNo.Text = mRm.GetString("S00356")
        chkProtect.Text = mRm.GetString("S00357")

    End Sub
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        REM bug 0009123:[C0005](应用)导出Excel时，点击“数据/布局”其中一项出错
        If Not IsPostBack Then
            REM 2014-5-6 数据库关闭后，报表可以正常显示，但选择必要字段项后，点击检索按钮，则出错（错误代码：-20000），该错误由LoktModOpen函数抛出，该函数的具体错误为-20000。
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, CStr(3859), mRm.GetString("S00272"), True)
                Return
            End If

            ' A missing or non-numeric setting leaves export off; for example "1" gives True and
            ' "0" gives False.
            If ConfigurationManager.AppSettings("exprotExlToLocal") IsNot Nothing AndAlso IsNumeric(ConfigurationManager.AppSettings("exprotExlToLocal")) Then
                mbCanExport = (CDbl(ConfigurationManager.AppSettings("exprotExlToLocal")) <> 0)
            End If

            REM 	权限按照 t 传入的 rtid 判定，如果传入参数不正确， 用 session 中的 rtid 判定
            REM  算法： 如果进入失败，则默认为报表的id
            REM 定位到报表后，权限已经变为报表权限， 此处判定出修改立即生效
            mRtId = Session("repref")
            REM  从t参数传进来
            If Request.QueryString("t") IsNot Nothing Then
                mRtId = (Request.QueryString("t"))
            End If

            Dim ac As New cACMgr
            ac.Connect(thisConn.m_stateForEsCore3, "", "")
            Dim bCanModify, bCanDelete, bAuthorized, bOther As Boolean
            ' UserTmpAcl fills all four flags by reference for the current user and report type,
            ' but only bCanModify is checked below.
            ac.UserTmpAcl(thisConn.m_stateForEsCore3.loginInfo.userId, mRtId, bCanModify, bCanDelete, bAuthorized, bOther)

            ' Export needs both the config switch and modify rights, and Response.End stops the
            ' rest of Page_Load once the message is written.
            If Not mbCanExport OrElse Not bCanModify Then
                Response.Write(mRm.GetString("S00360"))
                Response.End()
            End If

            REM 2013-06-30, 图标联动, 导出表的以 | 分隔
            If Request.QueryString("s") IsNot Nothing Then
                REM $s的值可能为空,注意
                mRcIds = Request.QueryString("s")
            End If
            If Request.QueryString("f") IsNot Nothing Then
                REM $f的值可能为空,注意
                mFormFlag = Request.QueryString("f")
            End If
            If Request.QueryString("kk") IsNot Nothing Then
                REM $kk的值可能为空,注意
                mKK = Request.QueryString("kk")
            End If

            ' The resolved report type id, from the session or from t, is stored in a hidden field
            ' so it stays in the page.
            hidRtId.Value = mRtId
            ' Binding runs last so the markup sees the fields filled above.
            Me.DataBind()
        End If
    End Sub


End Class
End Namespace
