''' <summary>
''' Values of IdCardInfo.ErrNumber as ReadIDCard sets them, read by IdCardReaderForm's timer.
''' </summary>
Friend Enum ERR_NUMBER
    SUCCESS = 0
    NO_ID_CARD = 1
    GET_ID_CARD_INFO_ERR = 2
    API_ERR = -1
End Enum

''' <summary>
''' Keys of the table that showAndReturn hands back. Its callers read the table by the numbers 0
''' to 10, so the keys are Integer constants.
''' </summary>
Friend NotInheritable Class INDEX
    Public Const NAME As Integer = 0
    Public Const SEX As Integer = 1
    Public Const ETHNIC As Integer = 2
    Public Const BIRTHDAY As Integer = 3
    Public Const ADDR As Integer = 4
    Public Const ID As Integer = 5
    Public Const STARTDATE As Integer = 6
    Public Const ENDDATE As Integer = 7
    Public Const OFFICE As Integer = 8
    Public Const NEWADDR As Integer = 9
    Public Const PHOTPATH As Integer = 10
End Class
