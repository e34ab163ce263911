' Fills a dropdown with the agent users of the current connection. Without a session connection it
' goes back to the index page. If no agent user qualifies, it continues straight to the frameset.
Option Strict Off
Imports ESBasic
Imports System.Web.UI.WebControls

Namespace ESWeb10.ESWeb10
    Public Class selectReplacer
        Inherits ESBasePage

        Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
        Protected WithEvents cboReplacer As System.Web.UI.WebControls.DropDownList

#Region " Windows 窗体设计器生成的代码 "

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' Response.Redirect ends the request here by default, so later code does not run
            ' without a connection.
            If Session("conn") Is Nothing = True Then
                Response.Redirect("../index.aspx")
            End If
            If IsPostBack = False Then
                Me.Page.DataBind()

                Dim sReplacers As String
                Dim replacerArray() As String
                Dim i As Integer
                Dim bShowSelf As Boolean
                Dim bHaventAddItem As Boolean
                Dim lsUid As Long
                Dim lsName As String

                bHaventAddItem = True
                sReplacers = ESVbPub.GetAgentUsers(thisConn)
                If sReplacers.Length > 0 Then
                    ' Records are comma-separated, and each splits on pipes into id, name and
                    ' flag.
                    replacerArray = sReplacers.Split(",")

                    ' GetAgentUsers返回的工号、姓名、信息顺序和ESAuthBiz.GetAgentUsersFuncry中定义的字段顺序相同
                    For i = 0 To UBound(replacerArray)

                        lsUid = CLng(Split(CStr(replacerArray.GetValue(i)), "|")(0))
                        lsName = Split(CStr(replacerArray.GetValue(i)), "|")(1)
                        bShowSelf = IIf(Split(CStr(replacerArray.GetValue(i)), "|")(2) = "1", True, False)

                        ' A record such as "5|A|0" adds item A with value 5, while a record with
                        ' flag "1" is skipped.
                        If Not bShowSelf Then
                            Me.cboReplacer.Items.Add(New ListItem(lsName, CStr(lsUid)))
                            bHaventAddItem = False
                        End If
                    Next
                End If

                ' The redirect also happens when the list is empty or every record was skipped.
                If bHaventAddItem Then
                    Response.Redirect("Frameset.aspx")
                End If

            End If
        End Sub

#End Region

    End Class
End Namespace
