''' <summary>
''' Shared and writable, so one assignment changes it for every grid.
''' </summary>
Public Class GridConst
   Public Shared cstColWidthChkBox As Integer = 30
   Public Shared cstColWidthPopButton As Integer = 100

End Class
