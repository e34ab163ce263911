' Declares reader functions in Termb.dll for opening and closing the port, authenticating a card,
' reading its content, saving the photo as a bitmap and querying the SAM. Each returns an Integer
' status code.
Imports System.IO

Class ReaderApi

#Region "declare"
    Friend Declare Function InitComm Lib "Termb.dll" (ByVal Port As Integer) As Integer
    Friend Declare Function InitCommExt Lib "Termb.dll" () As Integer
    Friend Declare Function CloseComm Lib "Termb.dll" () As Integer
    Friend Declare Function Authenticate Lib "Termb.dll" () As Integer
    Friend Declare Function Read_Content Lib "Termb.dll" (ByVal Active As Integer) As Integer

    ''' <summary>
    ''' SAMId is passed ByRef so the native call can hand the ID back through it.
    ''' </summary>
    Friend Declare Function GetSAMID Lib "Termb.dll" (ByRef SAMId As String) As Integer
    Friend Declare Function GetBmpPhoto Lib "Termb.dll" (ByVal path As String) As Integer
    Friend Declare Function GetSAMStatus Lib "Termb.dll" () As Integer

#End Region
End Class
