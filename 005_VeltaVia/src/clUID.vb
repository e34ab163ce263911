' Produces identifier strings. newGuid asks ole32 for a GUID and formats it as text, NewUID
' upper-cases text from ESBase's getTextID, and GetNumber reads the trailing digits of an
' identifier.
Imports System.Runtime.InteropServices

Partial Public Class CLUID
    Private Declare Function CoCreateGuid Lib "ole32.dll" _
    (<Out()> uid As Byte()) As Integer

    Private Declare Function StringFromGUID2 Lib "ole32.dll" _
    (uid As Byte(), <Out()> str As Char(), max As Integer) As Integer

    Private Declare Function GUIDFromString Lib "ole32.dll" _
    (str As Char(), <Out()> uid As Byte()) As Integer

    Private Const GUID_LEN As Integer = 16

    Private Shared m_u8valid As Boolean

    ''' <summary>
    ''' 获取一个Guid
    ''' </summary>
    Public Shared Function newGuid() As String
        Dim guid(15) As Byte
        Dim str = New [Char](127) {}
        Dim ret As Integer

        ' CoCreateGuid returns an HRESULT, so any nonzero value counts as failure.
        ret = CoCreateGuid(guid)
        If ret Then
            Throw New Exception(String.Format("CoCreateGuid failed, code is: {0}", ret))
        End If

        ' StringFromGUID2 returns the characters written including the terminating null. The
        ' braced form is 38 characters, so anything but 39 is failure, and Substring(1, 36) strips
        ' the braces.
        ret = StringFromGUID2(guid, str, 127)
        If ret <> 39 Then
            Throw New Exception(String.Format("StringFromGUID2 failed, code is: {0}", ret))
        End If
        Return New String(str).Substring(1, 36) '36 chars = 16 bytes

    End Function

    Public Shared Function NewUID() As String
        Dim guidStr As String = ESBase.Util.Encryption.Encryption.getTextID(ESBase.Util.Helper.CacheNowPersistTime.value, m_u8valid)
        guidStr = guidStr.ToUpper

        Return guidStr
    End Function

    Public Shared Function NewUIDD() As String
        Dim guidStr As String = ESBase.Util.Encryption.Encryption.getTextID(ESBase.Util.Helper.CacheNowPersistTime.value, m_u8valid)
        guidStr = ""

        Return guidStr
    End Function

    ''' <summary>
    ''' 不超过10个字符
    ''' </summary>
    Public Shared Function NewUid10() As String
        Dim guidStr As String = NewUID()
        Return guidStr
    End Function

    ''' <summary>
    ''' Converts the last 15 characters to a Long, so an id ending in 000000000001234 gives 1234. A
    ''' shorter id is converted whole, and a tail that is not a number throws.
    ''' </summary>
    Public Shared Function GetNumber(ByVal pUid As String) As Long
        Return CLng(Microsoft.VisualBasic.Right(pUid, 15))
    End Function
End Class
