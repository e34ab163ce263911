Namespace ESWeb10
    Partial Public Class TreeViewEx
        Inherits System.Web.UI.WebControls.TreeView
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Protected Overrides Function CreateNode() As System.Web.UI.WebControls.TreeNode
            ' The tree calls this for nodes it builds itself, such as during data binding.
            Return New TreeNodeEx()
        End Function
#End If

    End Class
    Partial Public Class TreeNodeEx
        Inherits System.Web.UI.WebControls.TreeNode


#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Protected Overrides Sub RenderPreText(ByVal writer As System.Web.UI.HtmlTextWriter)
            'Value标记…………
            writer.AddAttribute("value", Value)
            MyBase.RenderPreText(writer)
        End Sub
#End If
    End Class
End Namespace
