' Holds the result of one card read: text fields, dates, the photo and its path, plus ErrNumber
' and ErrDesc, which IdCardReader sets when a step fails.
Imports System.Drawing

Public Class IdCardInfo
    Public Name As String = ""
    Public Sex As String = ""
    Public Ethnic As String = ""
    Public BirthDay As Date
    Public Addr As String = ""
    Public Id As String = ""
    Public Office As String = ""
    Public StartDate As Date
    Public EndDate As Date
    Public Photo As Image
    Public NewAddr As String = ""
    Public PhotPath As String = ""
    Public ErrNumber As Integer = 0
    Public ErrDesc As String
End Class
