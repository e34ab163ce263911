''' <summary>
''' Shared and writable, so one assignment changes it for every grid.
''' </summary>
Public Class GridConst
   Public Shared cstColWidthChkBox As Integer = 30
   Public Shared cstColWidthPopButton As Integer = 100

   ''' <summary>
   ''' On Mono a text box cell's InitializeEditingControl puts its own text box in place of the
   ''' cell's EditType editor, and a header click reaches only ColumnHeaderMouseClick.
   ''' </summary>
   Friend Shared ReadOnly IsMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

End Class
