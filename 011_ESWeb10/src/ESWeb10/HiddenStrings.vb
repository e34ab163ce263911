' The product hides some of its strings (XML paths and attribute names of the form book, the resource
' keys of res) behind string tables that are not in the repository. These members only let the files
' that call them build: they decode nothing, and a call fails, naming the decoder it stands for.
Namespace UDA77emY7CBYbqpMbw
    Friend NotInheritable Class fRhgXJcOiCb0UJ93S1
        Friend Shared Function cfI84dsoo5(ByVal id As Integer) As String
            Throw New NotSupportedException("hidden string " & id & " of UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5: its table is not in the repository")
        End Function
    End Class
End Namespace

Namespace ProtectedStrings
    Friend NotInheritable Class StringDecoder
        Friend Shared Function GetString(ByVal id As Integer) As String
            Throw New NotSupportedException("hidden string " & id & " of ProtectedStrings.StringDecoder.GetString: its table is not in the repository")
        End Function
    End Class
End Namespace

Namespace StringDecryption
    Friend NotInheritable Class EncryptedStrings
        Friend Shared Function GetString(ByVal id As Integer) As String
            Throw New NotSupportedException("hidden string " & id & " of StringDecryption.EncryptedStrings.GetString: its table is not in the repository")
        End Function
    End Class
End Namespace

Namespace StringEncryption
    Friend NotInheritable Class StringDecryptor
        Friend Shared Function Decrypt(ByVal id As Integer) As String
            Throw New NotSupportedException("hidden string " & id & " of StringEncryption.StringDecryptor.Decrypt: its table is not in the repository")
        End Function
    End Class
End Namespace

Namespace StringProtection
    Friend NotInheritable Class StringDecoder
        Friend Shared Function Decode(ByVal id As Integer) As String
            Throw New NotSupportedException("hidden string " & id & " of StringProtection.StringDecoder.Decode: its table is not in the repository")
        End Function
    End Class
End Namespace

Namespace StringTable
    Friend NotInheritable Class Strings
        Friend Shared Function Decode(ByVal id As Integer) As String
            Throw New NotSupportedException("hidden string " & id & " of StringTable.Strings.Decode: its table is not in the repository")
        End Function
    End Class
End Namespace
