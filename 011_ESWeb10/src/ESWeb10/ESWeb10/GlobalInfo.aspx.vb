' Shows and edits the single company-information record kept through ESHomeRepo. On the first
' non-postback request the page fills the day and hour lists and then loads the record into the
' form. Clicking OK validates the bank account, reads the same record again, copies every form
' field onto it and saves it. Both paths need Session("conn") to be set. The lists must be filled
' before ShowInfo sets their selected indexes.
Imports ESBasic
Imports ESBasic.Helpers
Imports ESCore3
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions

Namespace ESWeb10.ESWeb10
Public Class GlobalInfo
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Without a session connection the error is reported and btnOk is hidden, so neither the
        ' load path nor the save path reaches the repository.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            DataBind()
            btnOk.Visible = False
            Exit Sub
        End If

        If Not IsPostBack Then
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If
            InitData()
            ShowInfo()
        End If
    End Sub

    ''' <summary>
    ''' The day list holds 1 to 30 at indexes 0 to 29, and the hour list holds 0 to 23 at matching
    ''' indexes; ShowInfo and btnOk_Click both rely on this index mapping.
    ''' </summary>
    Private Sub InitData()
        tab2.Style.Add("display", "none")

        For i As Integer = 1 To 30
            selDay.Items.Add(CStr(i))
        Next
        For i As Integer = 0 To 23
            selTime.Items.Add(CStr(i))
        Next
        selDay.SelectedIndex = 0
        selTime.SelectedIndex = 0
    End Sub

    Private Sub ShowInfo()
        Dim oInfo As New ESHome
        Dim repo As New ESHomeRepo
        repo.Connect(thisConn.m_stateForEsCore3, "", "")
        oInfo = repo.GetOne(True)

        With oInfo
            txtName.Value = .CompanyName
            txtAddress.Value = .Address
            txtCode.Value = .Zip
            txtPhone.Value = .Tel
            txtFax.Value = .Fax
            txtEmail.Value = .Email
            txtWeb.Value = .WebUrl
            txtBank.Value = .BankName
            txtBankAccount.Value = .BankAccount
            txtTax.Value = .TaxNo
            txtJPerson.Value = .JPerson
            ' A stored day of 0 selects index 0, which is shown as 1, and a day of 15 selects
            ' index 14, shown as 15.
            selDay.SelectedIndex = IIf(.AcctDay = 0, 0, .AcctDay - 1)
            selTime.SelectedIndex = .AcctTime
        End With
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        If Not Valid() Then Exit Sub


        Dim oInfo As New ESHome
        Dim repo As New ESHomeRepo
        repo.Connect(thisConn.m_stateForEsCore3, "", "")

        ' The form is copied onto the record just read, so any property not set below keeps the
        ' value that read returned.
        oInfo = repo.GetOne(True)
        With oInfo
            .CompanyName = txtName.Value
            .Address = txtAddress.Value
            .Zip = txtCode.Value
            .Tel = txtPhone.Value
            .Fax = txtFax.Value
            .Email = txtEmail.Value
            .WebUrl = txtWeb.Value
            .BankName = txtBank.Value
            .BankAccount = txtBankAccount.Value
            .TaxNo = txtTax.Value
            .JPerson = txtJPerson.Value
            ' Index 14 is saved as day 15, so a stored day of 0 comes back as 1 after one save.
            .AcctDay = selDay.SelectedIndex + 1
            .AcctTime = selTime.SelectedIndex

        End With

        If Not repo.Save(oInfo, False) Then
            errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
            Exit Sub
        End If

        Response.Write("<script type='text/javascript' language='javascript'>alert('" + mRm.GetString("S00146") + "');</script>") '提交成功

    End Sub

    Private Function Valid() As Boolean
        ' An empty account is accepted. Any other value must consist only of the digits 0 to 9.
        If txtBankAccount.Value <> "" And Not Regex.IsMatch(txtBankAccount.Value, "\A[0-9]+\z") Then
            '银行账号必须为半角数字
            errWindow.errDebug(Me, 651, mRm.GetString("S00651"), True)
            Return False
        End If
        Return True
    End Function

End Class
End Namespace
