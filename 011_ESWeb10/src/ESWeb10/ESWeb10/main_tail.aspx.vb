' Binds the page's data expressions when the resource manager is available; nothing else happens
' here.
Option Strict Off
Imports System.Drawing
Imports System.Web.UI
Namespace ESWeb10.ESWeb10
    Public Class main_tail
        Inherits ESBasePage

#Region "Web 窗体设计器生成的代码 "

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If mRm Is Nothing = False Then
                Me.Page.DataBind()
            End If
        End Sub

#End Region
    End Class
End Namespace
