' Shows the export options. On first load it restores the last chosen file type from the
' ExportFileType cookie, hides file type 1 unless isView is true, and keeps the rcIds parameter in
' a hidden field. A missing database session shows the error window and skips all of this.
Namespace ESWeb10.ESWeb10
Public Class exportView
    Inherits ESBasePage

    Private mbCanExport As Boolean = False ' 能否导出

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        REM bug 0009123:[C0005](应用)导出Excel时，点击“数据/布局”其中一项出错
        If Not IsPostBack Then
            REM 2014-5-6 数据库关闭后，报表可以正常显示，但选择必要字段项后，点击检索按钮，则出错（错误代码：-20000），该错误由LoktModOpen函数抛出，该函数的具体错误为-20000。
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, CStr(3859), mRm.GetString("S00272"), True)
                Return
            End If

            Dim exportType As String = WebPubFunc.GetCookie(Request, "ExportFileType", "ExportFileType", "")
            ' Any cookie value other than "0", "1" or "2" leaves the radio buttons at their markup
            ' defaults.
            If Not String.IsNullOrEmpty(exportType) Then
                If exportType = "0" Then
                    rdoFileType0.Checked = True
                ElseIf exportType = "1" Then
                    rdoFileType1.Checked = True
                ElseIf exportType = "2" Then
                    rdoFileType2.Checked = True
                End If
            End If
            Me.DataBind()

            Session("isView") = Request.QueryString("isView")
            ' CBool turns a missing isView into False, so type 1 is hidden; a value that is not a
            ' boolean string throws here.
            If Not CBool(Session("isView")) Then
                rdoFileType1.Visible = False
            End If
            ' The ids are kept only when the parameter exists, so the hidden field keeps its
            ' markup value otherwise.
            If Request.QueryString("rcIds") IsNot Nothing Then
                rcIds.Value = Request.QueryString("rcIds")
            End If

        End If
    End Sub
End Class
End Namespace
