' Lets the logged-in user set the MoveDirect option held on the session connection, where 0 maps
' to the "right" radio button and 1 to the "down" one. On first load the radios reflect the stored
' value; OK writes the choice back, saves it through ESUserRepo.SetOption and puts the connection
' object back in the session.
Imports ESDm.Security

Namespace ESWeb10.ESWeb10
Public Class personalSetting
    Inherits ESBasePage


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            DataBind()
            Exit Sub
        End If

        If Not IsPostBack Then
            ''国际化
            If Not (mRm Is Nothing) Then
                Page.DataBind()
            End If
            If Not Request.QueryString("login") Is Nothing Then
                ViewState("login") = Request.QueryString("login")
            Else
                ViewState("login") = ""
            End If

            ' Values other than 0 or 1 leave both radios as the markup sets them.
            If thisConn.m_oUserOption.MoveDirect = 0 Then
                Me.rdoToRight.Checked = True
                Me.rdoToDown.Checked = False
            ElseIf thisConn.m_oUserOption.MoveDirect = 1 Then
                Me.rdoToRight.Checked = False
                Me.rdoToDown.Checked = True
            End If
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.ServerClick
        ' If neither radio is checked, MoveDirect keeps its previous value, and that value is
        ' saved unchanged.
        If Me.rdoToRight.Checked Then
            thisConn.m_oUserOption.MoveDirect = 0
        ElseIf Me.rdoToDown.Checked Then
            thisConn.m_oUserOption.MoveDirect = 1
        End If
        ' The success text is shown only on True; on failure, SetUserOption has already reported
        ' the error.
        Dim blnSetOptionSuccess As Object = SetUserOption()
        If CType(blnSetOptionSuccess, Boolean) Then
            Me.lblStatus.Text = mRm.GetString("S5746")
        End If

    End Sub

    Private Function SetUserOption() As Boolean
        Dim oUserRepo As New ESUserRepo
        oUserRepo.Connect(thisConn.m_stateForEsCore3, "", "")

        oUserRepo.SetOption(thisConn.m_oUserOption, thisConn.m_stateForEsCore3.loginInfo.userId)
        If oUserRepo.ErrNumber Then
            errWindow.errDebug(Me, oUserRepo.ErrNumber, oUserRepo.ErrDescription, True)
            Return False
        End If

        ' The connection is written back to the session only after a successful save, so later
        ' requests read the updated option.
        Session("conn") = thisConn
        Return True
    End Function



End Class
End Namespace
