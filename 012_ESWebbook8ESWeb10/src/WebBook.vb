Public Interface IPushResult
    Sub PushV( ByRef h As Hashtable, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByVal v As String, ByVal txt As String, fId As Integer)
    Sub PushCell( ByRef h As Hashtable, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByVal bt As Integer, ByVal fId As Integer, ByVal v As String, ByVal txt As String, ByVal createdropdown As Boolean, ByVal s As String, ByVal sn As String, ByVal mia As Integer, ByVal src As String)
End Interface
<Serializable()> _
Public Structure BookData
    Public TpXml() As Byte
    Public LockArea() As Byte
    Public InputVars As String
    Public ArrV As ArrayList
    Public printProp() As Byte
    Public thisBook As BookProp
    Public rowsHidden As ArrayList
    Public rowsNotStd As ArrayList
    Public rowsStd As List(Of Integer)
    Public colsHidden As ArrayList
    Public signRcs As ESSignRcInfos
    Public Calculator As ESCalculator
    Public FldsHasAuth As String
End Structure
