' Tree node with an integer id, a name and a list of children, searched depth-first in pre-order
' by FindNode.
Namespace ESDm
Public Class DTreeNode
    Public id As Integer = 0
    Public name As String = ""
    Public Children As New List(Of DTreeNode)

    ''' <summary>
    ''' node must be Nothing on entry, since any non-Nothing value is taken as found and stops the
    ''' search; it stays Nothing when no id matches.
    ''' </summary>
    Public Sub FindNode(ByVal key As Integer, ByRef node As DTreeNode)
        If Me.id = key Then
            node = Me
            Return
        End If
        For i As Integer = 0 To Me.Children.Count - 1
            Me.Children(i).FindNode(key, node)
            If node IsNot Nothing Then
                Return
            End If
        Next
    End Sub
End Class
End Namespace
