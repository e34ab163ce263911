''' <summary>
''' Tree node with id, name and children; FindNode searches depth-first, setting ByRef node to the
''' first match, which should start as Nothing.
''' </summary>
Public Class DTreeNode
	Public id As Integer = 0
	Public name As String = ""
	Public Children As New List(Of DTreeNode)

	Public Sub FindNode(ByVal key As Integer, ByRef node As DTreeNode)
		If Me.id = key Then
			node = Me
		Else
			For i As Integer = 0 To Children.Count - 1
				Children.Item(i).FindNode(key, node)
				If Not node Is Nothing Then
					Exit For
				End If
			Next
		End If
	End Sub

End Class
