''' <summary>
''' Carries document search criteria: user, DM id, folders, names, check-in text and a time range.
''' </summary>
Public Class FindCond
    Public UserId As Integer
    Public DMId As Integer
    Public Folder As String         '间隔以','分隔
    Public DocName As String
    Public FileName As String
    Public BeginTime As Date
    Public EndTime As Date
    Public CheckInName As String
    Public CheckInMes As String

End Class
