''' <summary>frmDgn_FldStds's "distinct from itself" option.</summary>
Partial Friend Class frmDgn_FldStds
    ''' <summary>Shows or hides the "distinct from itself" option (the combo table style hides it, frmDgn_FldStds.ShowControl).</summary>
    Private Sub ShowChkDistinctFromSelf(ByVal show As Boolean)
        chkDistinctFromSelf.Visible = show
    End Sub
End Class
