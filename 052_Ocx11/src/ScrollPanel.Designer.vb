<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.Panel))> _
Partial Class ScrollPanel
    Inherits System.Windows.Forms.Panel

    'The field components is needed by the designer.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'The InitializeComponent procedure is required by the Designer.
    'It can be modified using the Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
    End Sub

End Class
