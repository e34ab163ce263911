''' <summary>
''' The find conditions of the document search (frmDm_SelectDoc): name, file name, who checked in, the check-in note and,
''' when ticked, the check-in period; OK writes them into the caller's ESDm FindCond, which DmDocs searches by.
''' </summary>
Public Class frmDm_FindDoc
    Inherits BaseDialogForm

    Friend ReadOnly txtDocName As New TextBox With {.Name = "txtDocName"}
    Friend ReadOnly txtFileName As New TextBox With {.Name = "txtFileName"}
    Friend ReadOnly txtCheckInName As New TextBox With {.Name = "txtCheckInName"}
    Friend ReadOnly txtCheckInMes As New TextBox With {.Name = "txtCheckInMes"}
    Friend ReadOnly chkTime As New CheckBox With {.Name = "chkTime", .Text = "Checked in between"}
    Friend ReadOnly dtpBegin As New DateTimePicker With {.Name = "dtpBegin"}
    Friend ReadOnly dtpEnd As New DateTimePicker With {.Name = "dtpEnd"}
    Private ReadOnly cmdOk As New Button With {.Name = "cmdOk", .Text = "OK", .DialogResult = DialogResult.OK}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2}
        For Each row In {({"Name", txtDocName}), ({"File", txtFileName}), ({"Checked in by", txtCheckInName}), ({"Note", txtCheckInMes})}
            grid.Controls.Add(New Label With {.Text = CStr(row(0)), .AutoSize = True})
            CType(row(1), Control).Width = 220
            grid.Controls.Add(CType(row(1), Control))
        Next
        grid.Controls.AddRange({chkTime, New Label(), dtpBegin, dtpEnd})
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({grid, buttons})
        AcceptButton = cmdOk
        CancelButton = cmdCancel
        Size = New Size(400, 260)
    End Sub

    ''' <summary>cond keeps its folder and repository; the other conditions are replaced on OK. Equal begin and end
    ''' times mean no period.</summary>
    Public Overloads Function ShowAndReturn(ByVal cond As ESDm.FindCond) As DialogResult
        txtDocName.Text = cond.DocName
        txtFileName.Text = cond.FileName
        txtCheckInName.Text = cond.CheckInName
        txtCheckInMes.Text = cond.CheckInMes
        chkTime.Checked = cond.BeginTime <> cond.EndTime
        If chkTime.Checked Then
            dtpBegin.Value = cond.BeginTime
            dtpEnd.Value = cond.EndTime
        End If
        If ShowDialog() <> DialogResult.OK Then Return DialogResult
        cond.DocName = txtDocName.Text.Trim()
        cond.FileName = txtFileName.Text.Trim()
        cond.CheckInName = txtCheckInName.Text.Trim()
        cond.CheckInMes = txtCheckInMes.Text.Trim()
        cond.BeginTime = If(chkTime.Checked, dtpBegin.Value.Date, Nothing)
        cond.EndTime = If(chkTime.Checked, dtpEnd.Value.Date.AddDays(1).AddSeconds(-1), Nothing)
        Return DialogResult
    End Function
End Class
