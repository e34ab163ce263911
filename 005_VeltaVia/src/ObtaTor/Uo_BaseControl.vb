Namespace ObtaTor
    ''' <summary>
    ''' Base of ObtaTor's user controls (053's workflow diagram, Uo_BaseGraphic, built here): VeltaVia's Uo_BaseControl.
    ''' </summary>
    Public Class Uo_BaseControl
        Inherits VeltaVia.Uo_BaseControl
    End Class
End Namespace
