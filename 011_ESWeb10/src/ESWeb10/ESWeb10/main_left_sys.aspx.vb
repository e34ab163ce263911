' Builds the system administration menu in the left pane and hands it to Menu.ShowTree. Full
' administrators and department administrators get different lists, and the home settings decide
' whether a registered-user management entry is added to either one. Each list sizes arrKeyName to
' fit its entries exactly before filling rows of group caption, item caption and page URL, with i
' advanced before every write.
Option Explicit On

Imports CoESOakLib
Imports CLDBCommon
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
    Partial Public Class main_left_sys
        Inherits ESBasePage

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If Not IsPostBack Then
                If Not (mRm Is Nothing) Then Page.DataBind()
            End If
            ' Callers with no session connection, or who are neither administrators nor department
            ' administrators, get an empty response; OrElse keeps the role test from running when
            ' the connection is missing.
            If Session.Item("conn") Is Nothing OrElse Not (thisConn.m_stateForEsCore3.loginInfo.isAdmin OrElse thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin) Then
                Response.End()
            End If
            If Session("conn") Is Nothing OrElse Session("conn").workByReplacer Then Exit Sub

            Dim arrKeyName As String(,)
            Dim i As Integer
            Dim j As Integer
            Dim regUserEnabled As Boolean

            Dim home As ESHome
            Dim h As New ESHomeRepo
            Dim connState As CESTypeConnState = thisConn.m_stateForEsCore3
            h.Connect(connState, "", "")

            ' RegUserEnabled from the home record controls both the array size and whether the
            ' registered-user entry appears.
            home = h.GetOne(True)
            regUserEnabled = home.RegUserEnabled
            Session.Item("target") = "main"

            ' An upper bound of 8 gives nine slots, matching the nine fixed administrator entries;
            ' the branches below resize the array for their own lists.
            ReDim arrKeyName(3, 8)

            i = -1
            If thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
                If regUserEnabled Then
                    ' One more slot for the registered-user entry, so indices run from 0 to 9.
                    ReDim arrKeyName(3, 9)
                End If
                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S00652")
                arrKeyName(2, i) = "../sys/GlobalInfo.aspx"

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S00685")
                arrKeyName(2, i) = "../sys/sysDeptsSet.aspx"

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S00672")
                arrKeyName(2, i) = "../sys/sysRolesSet.aspx"

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S00686")
                arrKeyName(2, i) = "../sys/sysUsersSet.aspx"

                ' This entry is placed right after user management, so every later entry shifts by
                ' one index when it is enabled.
                If regUserEnabled Then
                    i = i + 1
                    arrKeyName(0, i) = mRm.GetString("S00488")
                    arrKeyName(1, i) = mRm.GetString("S01102") '注册用户管理
                    arrKeyName(2, i) = "../sys/sysRegUsersSet.aspx"
                End If

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S00701")
                arrKeyName(2, i) = "../sys/sysTmpSet.aspx"

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S5755") '连接管理
                arrKeyName(2, i) = "../sys/sysConnection.aspx"

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S5775") '批场景管理
                arrKeyName(2, i) = "../sys/sysBatchSet.aspx"

                ' The last two entries fall under a second group caption, S00512, instead of
                ' S00488.
                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00512")
                arrKeyName(1, i) = mRm.GetString("S00489")
                arrKeyName(2, i) = "../sys/DefinedUrlList.aspx"

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00512")
                arrKeyName(1, i) = mRm.GetString("S00508")
                arrKeyName(2, i) = "../sa/styledesign.aspx"
            ElseIf thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin Then
                ' A department administrator gets three entries (departments, roles and users) at
                ' indices 0 to 2, or four entries when registered users are enabled.
                ReDim arrKeyName(3, 2)
                If regUserEnabled Then
                    ReDim arrKeyName(3, 3)
                End If

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S00685")
                arrKeyName(2, i) = "../sys/sysDeptsSet.aspx"

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S00672")
                arrKeyName(2, i) = "../sys/sysRolesSet.aspx"

                i = i + 1
                arrKeyName(0, i) = mRm.GetString("S00488")
                arrKeyName(1, i) = mRm.GetString("S00686")
                arrKeyName(2, i) = "../sys/sysUsersSet.aspx"

                If regUserEnabled Then
                    i = i + 1
                    arrKeyName(0, i) = mRm.GetString("S00488")
                    arrKeyName(1, i) = mRm.GetString("S01102") '注册用户管理
                    arrKeyName(2, i) = "../sys/sysRegUsersSet.aspx"
                End If
            End If

            Dim mn As New Menu
            mn.ShowTree(Me, arrKeyName, 0)
            mn = Nothing
        End Sub

    End Class
End Namespace
