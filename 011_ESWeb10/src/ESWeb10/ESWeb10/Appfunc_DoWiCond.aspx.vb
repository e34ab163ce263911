' Lets the user choose between no date filter and a start/end date range, keeping the choice in
' the "DoWiCond" session value as either "all" or "start,end". On first load setTCond reads that
' value back into the radio buttons and date boxes, and btnQry_Click writes it again and redirects
' to haveDone.aspx with ifHasCond=1.
Namespace ESWeb10.ESWeb10
Partial Class Appfunc_DoWiCond
    Inherits ESBasePage

    Public msBrowserLang As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            setTCond()
            Me.DataBind()
        End If
    End Sub

    Private Sub setTCond()
        Dim aCond(2) As String
        ' An empty value is treated the same as "all": the date boxes and both calendar images are
        ' disabled.
        If Session("DoWiCond") = "all" Or Session("DoWiCond") = "" Then
            rboAll.Checked = True
            txtStartDate.Enabled = False
            txtEndDate.Enabled = False
            imgStart.Attributes.Add("disabled", "disabled")
            imgEnd.Attributes.Add("disabled", "disabled")
        Else
            rboCond.Checked = True
            txtStartDate.Enabled = True
            txtEndDate.Enabled = True
            imgStart.Attributes.Remove("disabled")
            imgEnd.Attributes.Remove("disabled")
            Dim strCond As String
            strCond = Session("DoWiCond").ToString
            ' The value is split on the comma that btnQry_Click writes, so the first part is the
            ' start date and the second part is the end date.
            aCond = strCond.Split(","c)
            txtStartDate.Text = aCond(0)
            txtEndDate.Text = aCond(1)
        End If
    End Sub
    Protected Sub btnQry_Click(sender As Object, e As EventArgs) Handles btnQry.Click
        If rboAll.Checked Then
            Session("DoWiCond") = "all"
        Else
            ' Both dates are trimmed and joined with one comma, which is the format setTCond
            ' splits when the page opens again.
            Session("DoWiCond") = txtStartDate.Text.Trim & "," & txtEndDate.Text.Trim
        End If
        Response.Redirect("../Appfunc/haveDone.aspx?ifHasCond=1")


    End Sub
End Class
End Namespace
