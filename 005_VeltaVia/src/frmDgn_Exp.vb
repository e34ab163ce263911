''' <summary>
''' The expression editor that the rule, view, workflow and field dialogs open (CMControl.InputExp and the rest): the
''' expression as text, under the caller's title; OK hands it back. An expression that is one "table.field" of the source
''' tables is a field (expIsFld).
''' </summary>
Public Class frmDgn_Exp
    Inherits BaseDialogForm

    Friend WithEvents txtExp As New TextBox With {.Name = "txtExp", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
    Private ReadOnly lblTitle As New Label With {.Name = "lblTitle", .Dock = DockStyle.Top, .AutoSize = False, .Height = 36}
    Private WithEvents cmdOk As New Button With {.Name = "cmdOk", .Text = "OK", .DialogResult = DialogResult.OK}
    Private WithEvents cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    ''' <summary>The rule word's parameters and the object the rule is on, set by the rule dialogs before they open it.</summary>
    Public Property WordParams As String = ""
    Public Property ObjType As CESEnum_objType

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({txtExp, lblTitle, buttons})
        AcceptButton = cmdOk
        CancelButton = cmdCancel
        Size = New Size(520, 320)
        StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>exp, expIsFld and expType change only on OK; the expression's type is the one the caller requires, or its
    ''' own where none is.</summary>
    Public Overloads Function ShowAndReturn(ByRef exp As String, Optional ByRef expIsFld As Boolean = False, Optional ByRef expType As Enum_ExpDataType = Enum_ExpDataType.None,
                                  Optional ByVal useFor As Enum_esExpUseFor = Enum_esExpUseFor.All, Optional ByVal typeRequried As Enum_ExpDataType = Enum_ExpDataType.Any,
                                  Optional ByRef sourceTables As String = "", Optional ByVal hostRtId As String = "", Optional ByVal formTitle As String = "",
                                  Optional ByVal createOnly As Boolean = False, Optional ByVal caxDocType As Integer = 0, Optional ByVal caxXmlStr As String = "",
                                  Optional ByVal enumXml As String = "", Optional ByVal fillExp As String = "", Optional ByRef joinCond As String = "") As DialogResult
        txtExp.Text = exp
        lblTitle.Text = formTitle
        If ShowDialog() <> DialogResult.OK Then Return DialogResult
        exp = txtExp.Text.Trim()
        expIsFld = IsField(exp, sourceTables)
        If typeRequried <> Enum_ExpDataType.Any Then expType = typeRequried
        Return DialogResult
    End Function

    ''' <summary>True where exp is "table.field" of one of the comma-separated source tables.</summary>
    Private Shared Function IsField(ByVal exp As String, ByVal sourceTables As String) As Boolean
        Dim parts() As String = exp.Split("."c)
        If parts.Length <> 2 OrElse parts(1) = "" Then Return False
        Return sourceTables.Split(","c).Any(Function(t) String.Equals(t.Trim(), parts(0), StringComparison.OrdinalIgnoreCase))
    End Function
End Class
