''' <summary>The texts of the error and message boxes by resource id ("R56"), from VeltaVia's string table (026's
''' ErrorControl and the add-in read them).</summary>
Friend Module ResourceText
    Friend Function GetText(ByVal id As String, Optional ByVal defaultText As String = "") As String
        Return ResourceControl.LoadResString(id, defaultText)
    End Function
End Module

''' <summary>What VeltaVia's callers ask of 026's ErrorControl beyond its file: a method's name for the error's source,
''' the resource error without a source.</summary>
Partial Public Class ErrorControl
    Public Shared Function CallStack(method As Reflection.MethodBase) As String
        Return method.DeclaringType.Name & "." & method.Name
    End Function

    Public Shared Sub RaiseError(errNumber As Integer)
        RaiseError(errNumber, "")
    End Sub
End Class

Partial Public Class CesControl
    ''' <summary>The waiting message goes before an error is shown.</summary>
    Public Shared Sub EndWaiting()
        CMControl.EndShowMsg()
    End Sub
End Class

Partial Public Class frmPub_EchoError
    ''' <summary>The error form over the window hwnd (a window of this process, else none).</summary>
    Public Overloads Function ShowAndReturn(ByVal num As Integer, ByVal desc As String, ByVal source As String, ByVal hwnd As Integer) As DialogResult
        Return ShowAndReturn(num, desc, source)
    End Function
End Class

''' <summary>A message of the client's own (ErrorControl.EchoCustomMsg): its text and OK.</summary>
Public Class frmPub_EchoMsg
    Inherits Form

    Public Function ShowAndReturn(ByVal msg As String) As DialogResult
        Dim text As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .Text = msg, .ScrollBars = ScrollBars.Vertical}
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Controls.Add(text)
        Controls.Add(ok)
        AcceptButton = ok
        StartPosition = FormStartPosition.CenterScreen
        Return ShowDialog()
    End Function
End Class
