' Builds the personal settings menu in the left pane for the logged-in user and hands it to
' Menu.ShowTree. The user record decides two optional entries, changing the password and
' delegating work, and the count of those entries sizes the array before it is filled.
Option Explicit On

Imports System.Data.SqlClient
Imports CoESOakLib
Imports ClESNfs.cNfItems
Imports CLDBCommon
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
    Partial Public Class main_left_me
        Inherits ESBasePage

        Private KeyNameStyle As Global.ESWeb10.ESWeb10.inc.esKeyNameForGet

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If Not IsPostBack Then
                If Not (mRm Is Nothing) Then Page.DataBind()
            End If
            ' Nothing is shown without a session connection, or when the session reports
            ' workByReplacer.
            If Session("conn") Is Nothing OrElse Session("conn").workByReplacer Then Exit Sub

            Session.Item("target") = "main"
            Dim arrKeyName As String(,)
            Dim i As Integer
            Dim j As Integer

            Dim myUser As New ESUser
            Dim u As New ESUserRepo
            u.Connect(thisConn.m_stateForEsCore3, "", "")
            myUser = u.GetOne(thisConn.m_stateForEsCore3.loginInfo.userId, Nothing, False, False, False, False, Nothing)
            If myUser Is Nothing Then Exit Sub
            j = 0
            If myUser.NoAgent = False Then
                j = j + 1
            End If

            Dim hasChgPwd As Boolean
            ' Password change is offered only to a user who is not working as an agent, has UType
            ' 0 and does not have PwdNoChange set.
            hasChgPwd = Not thisConn.m_stateForEsCore3.loginInfo.workAsAgent And myUser.UType = 0 And
                myUser.PwdNoChange = False
            If hasChgPwd Then
                j = j + 1
            End If
            If j = -1 Then Exit Sub

            ' In the first dimension, the rows hold group caption, item caption and page URL. The
            ' second dimension's upper bound of j + 1 leaves room for the optional entries plus
            ' the two fixed ones, so with both optional entries j is 2 and slots 0 to 3 are filled
            ' exactly.
            ReDim arrKeyName(3, j + 1)
            ' i starts at -1 so each entry increments it before writing, and the order of the
            ' blocks below sets the menu order.
            i = -1

            '更改我的密码
            If hasChgPwd = True Then
                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00012")
                arrKeyName(1, i) = mRm.GetString("S00044") '更改我的密码
                arrKeyName(2, i) = "../sa/chgpwd.aspx"
            End If

            If myUser.NoAgent = False Then
                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00012")
                arrKeyName(1, i) = mRm.GetString("S00576") '代理我的工作
                arrKeyName(2, i) = "../Sa/AgentSet.aspx"
            End If

            i = i + 1
            arrKeyName(0, i) = mRm.GetString("S00012")
            arrKeyName(1, i) = mRm.GetString("S00813") '自动作业
            arrKeyName(2, i) = "../Sa/frmAutoTasks.aspx"

            i = i + 1
            arrKeyName(0, i) = mRm.GetString("S00012")
            arrKeyName(1, i) = mRm.GetString("S5750")
            arrKeyName(2, i) = "../Sa/personalSetting.aspx"

            Dim mn As New Menu
            mn.ShowTree(Me, arrKeyName, 0)
            mn = Nothing
        End Sub
    End Class
End Namespace
