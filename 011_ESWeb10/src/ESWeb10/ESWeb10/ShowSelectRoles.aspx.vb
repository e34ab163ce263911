' Shows a two-list role picker. On first load it reads the already chosen role ids and an optional
' list of ids to exclude from the query string. It then fills one list with roles not yet chosen
' and another with the chosen ones. The exclusion list is kept in ViewState, cut down by GetCanSel
' to built-in roles only, and then read by GetRoles, so GetCanSel must run first. Postbacks skip
' the reload and leave both lists to ViewState.
Namespace ESWeb10.ESWeb10
Partial Public Class ShowSelectRoles
    Inherits ESBasePage

#Region "载入窗体"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sRoleIds As String
        Dim sRoleNames As String
        If Not mRm Is Nothing Then Page.DataBind()

        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Page.DataBind()
            Exit Sub
        End If

        ' Lists are filled only on first load; on postback they keep what the client and ViewState
        ' hold.
        If Page.IsPostBack Then Exit Sub

        If (Not Request.QueryString("Ids") Is Nothing) Then
            sRoleIds = Request.QueryString("Ids").ToString
        Else
            sRoleIds = ""
        End If

        If (Not Request.QueryString("Nms") Is Nothing) Then
            sRoleNames = Server.UrlDecode(Request.QueryString("Nms").ToString)
        Else
            sRoleNames = ""
        End If
        If Not (Request.QueryString("rolesCanSel") Is Nothing) Then
            ViewState("rolesCanSel") = Request.QueryString("rolesCanSel")
        Else
            ViewState("rolesCanSel") = ""
        End If
        ' Must run before GetRoles, which hides any role whose id is still in rolesCanSel after
        ' this filtering.
        GetCanSel()

        GetRoles(sRoleIds, sRoleNames)
    End Sub

#End Region

#Region "主要函数"

    Private Sub GetCanSel()
        If ViewState("rolesCanSel") = "" Then
            Exit Sub
        End If

        ' If a lookup fails or returns Nothing, the failing statement is skipped and bBuiltIn
        ' stays False, so that id is dropped instead of stopping the page.
        On Error Resume Next

        Dim aryIds As String() = Split(ViewState("rolesCanSel"), ",")
        Dim i As Integer
        Dim role As ESRole
        Dim rleRp As New ESRoleRepo
        rleRp.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim sReturn As String = ""

        For i = 0 To UBound(aryIds)
            role = Nothing
            role = rleRp.GetOne(aryIds(i), False)

            Dim bBuiltIn As Boolean = False
            bBuiltIn = role.BuiltIn
            If bBuiltIn Then
                sReturn = IIf(sReturn = "", aryIds(i), sReturn & "," & aryIds(i))
            End If
            role = Nothing
        Next
        ' Only built-in ids are kept: for "4,9" where only role 9 is built in, rolesCanSel becomes
        ' "9".
        ViewState("rolesCanSel") = sReturn
    End Sub


    Private Sub GetRoles(ByVal sRoleIds As String, ByVal sRoleNames As String)
        Dim intRec As Integer
        Dim Roles As New ESRoles
        Dim rleRp As New ESRoleRepo
        Try
            rleRp.Connect(thisConn.m_stateForEsCore3, "", "")

            Roles = rleRp.GetList(False, "", False, True)

            If Roles Is Nothing Then
                errWindow.errDebug(Me, rleRp.ErrNumber, rleRp.ErrDescription, True)
                Roles = Nothing
                Page.DataBind()
                Exit Sub
            Else
                If Roles.Count = 0 Then
                    Exit Sub
                End If

                With Roles
                    For intRec = 0 To .Count - 1
                        ' Ids are wrapped in commas so only whole ids match: with Ids "3,12", role
                        ' 1 searches for ",1," in ",3,12," and does not find it, so it goes to the
                        ' available list.
                        If sRoleIds = "" Or (sRoleIds <> "" And InStr("," + sRoleIds + ",", "," & .Item(intRec).Id & ",") = 0) Then
                            ' In both branches, a role listed in the filtered rolesCanSel is left
                            ' out of both lists.
                            If ViewState("rolesCanSel") = "" Or (ViewState("rolesCanSel") <> "" And InStr("," & ViewState("rolesCanSel") & ",", "," & .Item(intRec).Id & ",") = 0) Then
                                Me.lstRoles.Items.Add(.Item(intRec).Name)
                                Me.lstRoles.Items(Me.lstRoles.Items.Count - 1).Text = .Item(intRec).Name
                                Me.lstRoles.Items(Me.lstRoles.Items.Count - 1).Value = .Item(intRec).Id
                            End If

                        Else
                            If ViewState("rolesCanSel") = "" Or (ViewState("rolesCanSel") <> "" And InStr("," & ViewState("rolesCanSel") & ",", "," & .Item(intRec).Id & ",") = 0) Then
                                Me.lstSelRoles.Items.Add(.Item(intRec).Name)
                                Me.lstSelRoles.Items(Me.lstSelRoles.Items.Count - 1).Text = .Item(intRec).Name
                                Me.lstSelRoles.Items(Me.lstSelRoles.Items.Count - 1).Value = .Item(intRec).Id
                            End If
                        End If
                    Next
                    lstRoles.SelectedIndex = 0
                End With
            End If
        Catch e As Exception
            ' Rethrows as a plain Exception whose message carries the original exception's full
            ' text and stack.
            Throw New Exception(e.ToString)
        Finally
            Roles = Nothing
        End Try

    End Sub

#End Region


End Class
End Namespace
