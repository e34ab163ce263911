''' <summary>
''' Declares a public class with no members, so its instances carry no state or behavior.
''' </summary>
Public Class InputEx

End Class
