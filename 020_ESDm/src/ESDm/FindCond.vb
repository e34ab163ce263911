Namespace ESDm
''----文档查询条件
Public Class FindCond
    ''-------查询调用者的ID
    Public UserId As Integer
    ''---保存的类型（正式文档库、本地库）
    Public DMId As Integer
    ''-------查询的档案夹范围的档案夹对象
    Public Folder As String
    ''-------文档名称
    Public DocName As String
    ''-------文档文件名
    Public FileName As String
    ''-------操作事件类型按CheckIn时间查询的起始时间
    Public BeginTime As Date
    ''-------操作事件类型按CheckIn时间查询的截止时间
    Public EndTime As Date
    ''-------操作事件类型按签入者名称
    Public CheckInName As [String]
    ''-------操作事件类型按签入者附加信息
    Public CheckInMes As [String]
End Class
End Namespace
