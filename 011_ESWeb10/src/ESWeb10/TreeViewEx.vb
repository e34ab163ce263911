' A TreeView subclass whose nodes are TreeNodeEx. Each node adds its Value as a "value" attribute
' before the base pre-text rendering, so the attribute lands on the next tag written.
Namespace ESWeb10
    Partial Public Class TreeViewEx
        Inherits System.Web.UI.WebControls.TreeView
        Protected Overrides Function CreateNode() As System.Web.UI.WebControls.TreeNode
            Return New TreeNodeEx()
        End Function

    End Class
    Partial Public Class TreeNodeEx
        Inherits System.Web.UI.WebControls.TreeNode


        Protected Overrides Sub RenderPreText(ByVal writer As System.Web.UI.HtmlTextWriter)
            'Value标记…………
            writer.AddAttribute("value", Value)
            MyBase.RenderPreText(writer)
        End Sub
    End Class
End Namespace
