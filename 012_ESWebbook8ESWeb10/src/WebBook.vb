' Declares a callback contract for pushing cell results, addressed by sheet, row and column, into
' a caller's Hashtable. Also declares a serializable bundle of a workbook's template bytes, row
' and column lists, signatures and calculator.
Namespace ESWeb10.ESWeb10
Public Interface IPushResult
    ''' <summary>
    ''' Both methods take the Hashtable ByRef, so an implementation may replace the caller's table
    ''' itself, not only add entries to it.
    ''' </summary>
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
    Public signRcs As ESSignRcInfos   '工作内，工作流中的签章
    Public Calculator As ESCalculator
    Public FldsHasAuth As String  '存储有权限的字段，在自动计算时，如果管理员不在某个角色，则不进行计算
End Structure
End Namespace
