Option Strict On
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ESWeb10
Partial Public Class TreeViewEx
	Inherits TreeView

	''' <summary>
	''' Nodes the tree creates itself become TreeNodeEx.
	''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
	Protected Overrides Function CreateNode() As TreeNode
		Return New TreeNodeEx
	End Function
#End If
End Class

Partial Public Class TreeNodeEx
	Inherits TreeNode

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
	Protected Overrides Sub RenderPreText(ByVal writer As HtmlTextWriter)
	    writer.AddAttribute(HtmlTextWriterAttribute.Value, Value)
	    ' Must come before the base call, since queued attributes attach to the next tag written.
	    MyBase.RenderPreText(writer)
	End Sub
#End If
End Class
End Namespace
