<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MyNoEditCboAllowFilter
    Inherits MyNoEditCbo

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.cboFilter = New MyCbo()
        Me.cboFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cboFilter.Visible = True
        Me.cboFilter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Controls.Add(Me.cboFilter)
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents cboFilter As MyCbo

End Class
