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

' 021's BaseBook.AutoPostback's hidden strings: DynamicCast.<member>(DynamicCast.pVt7PmX8gyqhQMBlsy2), one member a string.
Friend NotInheritable Class DynamicCast
    Friend Shared ReadOnly pVt7PmX8gyqhQMBlsy2 As Object = Nothing
    Private Shared Function Hidden(ByVal member As String) As String
        Throw New NotSupportedException("hidden string DynamicCast." & member & ": its table is not in the repository")
    End Function
    Friend Shared Function ABJBFMgjrdkPmzmROr3(ByVal table As Object) As String
        Return Hidden("ABJBFMgjrdkPmzmROr3")
    End Function
    Friend Shared Function By8ZingHAwnPwvVqmp3(ByVal table As Object) As String
        Return Hidden("By8ZingHAwnPwvVqmp3")
    End Function
    Friend Shared Function CCBOUalBafFF61rhLi1(ByVal table As Object) As String
        Return Hidden("CCBOUalBafFF61rhLi1")
    End Function
    Friend Shared Function CbLI8RqYK6b7WX4Vuc4(ByVal table As Object) As String
        Return Hidden("CbLI8RqYK6b7WX4Vuc4")
    End Function
    Friend Shared Function FkovjmLk1ZdrahCE5t6(ByVal table As Object) As String
        Return Hidden("FkovjmLk1ZdrahCE5t6")
    End Function
    Friend Shared Function G0nQlaNgo0mTUyCMbQ3(ByVal table As Object) As String
        Return Hidden("G0nQlaNgo0mTUyCMbQ3")
    End Function
    Friend Shared Function HIGUr5R2u5RRkzxQVi1(ByVal table As Object) As String
        Return Hidden("HIGUr5R2u5RRkzxQVi1")
    End Function
    Friend Shared Function HewmV8HlcIhp4tEXgG1(ByVal table As Object) As String
        Return Hidden("HewmV8HlcIhp4tEXgG1")
    End Function
    Friend Shared Function I3andD2fjQJWszOhgN1(ByVal table As Object) As String
        Return Hidden("I3andD2fjQJWszOhgN1")
    End Function
    Friend Shared Function IYS7vOJkkFPkTzl6lU7(ByVal table As Object) As String
        Return Hidden("IYS7vOJkkFPkTzl6lU7")
    End Function
    Friend Shared Function IhfzoewF9Le8Q6e8jmj(ByVal table As Object) As String
        Return Hidden("IhfzoewF9Le8Q6e8jmj")
    End Function
    Friend Shared Function Ik0rY1MCfebOvwbHs83(ByVal table As Object) As String
        Return Hidden("Ik0rY1MCfebOvwbHs83")
    End Function
    Friend Shared Function J60TIFu5y61AgvAed5(ByVal table As Object) As String
        Return Hidden("J60TIFu5y61AgvAed5")
    End Function
    Friend Shared Function JR1GAgY8bXfFYgp4bn(ByVal table As Object) As String
        Return Hidden("JR1GAgY8bXfFYgp4bn")
    End Function
    Friend Shared Function LL9UsrnU0bWc7efl726(ByVal table As Object) As String
        Return Hidden("LL9UsrnU0bWc7efl726")
    End Function
    Friend Shared Function NM8h6Qo8AcJp63Yzxj1(ByVal table As Object) As String
        Return Hidden("NM8h6Qo8AcJp63Yzxj1")
    End Function
    Friend Shared Function NQGf5BmJofYlFWlyH1(ByVal table As Object) As String
        Return Hidden("NQGf5BmJofYlFWlyH1")
    End Function
    Friend Shared Function OpcxAFL7RSMZBFiXmM3(ByVal table As Object) As String
        Return Hidden("OpcxAFL7RSMZBFiXmM3")
    End Function
    Friend Shared Function PLFRjwr91S3x1paDqr3(ByVal table As Object) As String
        Return Hidden("PLFRjwr91S3x1paDqr3")
    End Function
    Friend Shared Function QbAE8w4VYp3NNtWXI92(ByVal table As Object) As String
        Return Hidden("QbAE8w4VYp3NNtWXI92")
    End Function
    Friend Shared Function QjLxbnnrON3b63LXh82(ByVal table As Object) As String
        Return Hidden("QjLxbnnrON3b63LXh82")
    End Function
    Friend Shared Function R1l26bH3a9rjdXgDgm3(ByVal table As Object) As String
        Return Hidden("R1l26bH3a9rjdXgDgm3")
    End Function
    Friend Shared Function SjoNkD6uV5Ubcs6P7O5(ByVal table As Object) As String
        Return Hidden("SjoNkD6uV5Ubcs6P7O5")
    End Function
    Friend Shared Function UWSdhISwbWtxn2YnOq(ByVal table As Object) As String
        Return Hidden("UWSdhISwbWtxn2YnOq")
    End Function
    Friend Shared Function VFGggXExgoMMY9WZhC(ByVal table As Object) As String
        Return Hidden("VFGggXExgoMMY9WZhC")
    End Function
    Friend Shared Function VOypGkDNKXZVr7APp67(ByVal table As Object) As String
        Return Hidden("VOypGkDNKXZVr7APp67")
    End Function
    Friend Shared Function WC951nSyJR3XKK6Gc72(ByVal table As Object) As String
        Return Hidden("WC951nSyJR3XKK6Gc72")
    End Function
    Friend Shared Function WEjykqb0Iwftgj1wGv3(ByVal table As Object) As String
        Return Hidden("WEjykqb0Iwftgj1wGv3")
    End Function
    Friend Shared Function XwUoDHBC6V43YPljjE2(ByVal table As Object) As String
        Return Hidden("XwUoDHBC6V43YPljjE2")
    End Function
    Friend Shared Function ZCQfeKpR32nymbbtvx4(ByVal table As Object) As String
        Return Hidden("ZCQfeKpR32nymbbtvx4")
    End Function
    Friend Shared Function ZlT5hUtKvKbxLgVlmB4(ByVal table As Object) As String
        Return Hidden("ZlT5hUtKvKbxLgVlmB4")
    End Function
    Friend Shared Function a1v7Ky5QIE1VYldPXp2(ByVal table As Object) As String
        Return Hidden("a1v7Ky5QIE1VYldPXp2")
    End Function
    Friend Shared Function bYp7NppT7hyp5fPNnY3(ByVal table As Object) As String
        Return Hidden("bYp7NppT7hyp5fPNnY3")
    End Function
    Friend Shared Function bfaJxvxFIALdFOByebd2(ByVal table As Object) As String
        Return Hidden("bfaJxvxFIALdFOByebd2")
    End Function
    Friend Shared Function bl8VM8Ez49AKqDnrlH1(ByVal table As Object) As String
        Return Hidden("bl8VM8Ez49AKqDnrlH1")
    End Function
    Friend Shared Function d1696WjjOLsjXd9vMZ2(ByVal table As Object) As String
        Return Hidden("d1696WjjOLsjXd9vMZ2")
    End Function
    Friend Shared Function eJCCpo7cAIfT3Pltqf0(ByVal table As Object) As String
        Return Hidden("eJCCpo7cAIfT3Pltqf0")
    End Function
    Friend Shared Function f5O703jUQ0NdHUUBc52(ByVal table As Object) As String
        Return Hidden("f5O703jUQ0NdHUUBc52")
    End Function
    Friend Shared Function f7QptqMRF40pQ59lOO(ByVal table As Object) As String
        Return Hidden("f7QptqMRF40pQ59lOO")
    End Function
    Friend Shared Function fCARU7YnKEGuc1TXeP0(ByVal table As Object) As String
        Return Hidden("fCARU7YnKEGuc1TXeP0")
    End Function
    Friend Shared Function fHVRjXN2tLznnypijG4(ByVal table As Object) As String
        Return Hidden("fHVRjXN2tLznnypijG4")
    End Function
    Friend Shared Function gTO383kgdixhSdW1kD0(ByVal table As Object) As String
        Return Hidden("gTO383kgdixhSdW1kD0")
    End Function
    Friend Shared Function hWY8MZuQBechDkR2TG1(ByVal table As Object) As String
        Return Hidden("hWY8MZuQBechDkR2TG1")
    End Function
    Friend Shared Function j2WVxOFOr88tDwcsYE4(ByVal table As Object) As String
        Return Hidden("j2WVxOFOr88tDwcsYE4")
    End Function
    Friend Shared Function j7uCYQoBFZo92RwCr72(ByVal table As Object) As String
        Return Hidden("j7uCYQoBFZo92RwCr72")
    End Function
    Friend Shared Function jckHYSxF8sznSNZfK11(ByVal table As Object) As String
        Return Hidden("jckHYSxF8sznSNZfK11")
    End Function
    Friend Shared Function jd0HXtan64cJukcqy35(ByVal table As Object) As String
        Return Hidden("jd0HXtan64cJukcqy35")
    End Function
    Friend Shared Function kDTP0vWCAaKn6uN12D1(ByVal table As Object) As String
        Return Hidden("kDTP0vWCAaKn6uN12D1")
    End Function
    Friend Shared Function kWQUD3KJhMLEGlsGD73(ByVal table As Object) As String
        Return Hidden("kWQUD3KJhMLEGlsGD73")
    End Function
    Friend Shared Function m1iXxbtMMsX3swXHFs2(ByVal table As Object) As String
        Return Hidden("m1iXxbtMMsX3swXHFs2")
    End Function
    Friend Shared Function m2qwKxhTudxgYcdSqKh2(ByVal table As Object) As String
        Return Hidden("m2qwKxhTudxgYcdSqKh2")
    End Function
    Friend Shared Function m90tJjUEydrrbTr9O1(ByVal table As Object) As String
        Return Hidden("m90tJjUEydrrbTr9O1")
    End Function
    Friend Shared Function mWa6qx8tF8c653exqj4(ByVal table As Object) As String
        Return Hidden("mWa6qx8tF8c653exqj4")
    End Function
    Friend Shared Function mYpxM5wfKc8CbMRQTu(ByVal table As Object) As String
        Return Hidden("mYpxM5wfKc8CbMRQTu")
    End Function
    Friend Shared Function mhClsTdPCS0nzNmGLA(ByVal table As Object) As String
        Return Hidden("mhClsTdPCS0nzNmGLA")
    End Function
    Friend Shared Function oB1Vd3rIqpabzIeWGK7(ByVal table As Object) As String
        Return Hidden("oB1Vd3rIqpabzIeWGK7")
    End Function
    Friend Shared Function pzJst1Rk5Up6c6wK6ei(ByVal table As Object) As String
        Return Hidden("pzJst1Rk5Up6c6wK6ei")
    End Function
    Friend Shared Function qCgf31zEtbrMqtesEZ2(ByVal table As Object) As String
        Return Hidden("qCgf31zEtbrMqtesEZ2")
    End Function
    Friend Shared Function qaPmtskHEVWa6rAPK0(ByVal table As Object) As String
        Return Hidden("qaPmtskHEVWa6rAPK0")
    End Function
    Friend Shared Function r025FTPy9J0cq3sUL3(ByVal table As Object) As String
        Return Hidden("r025FTPy9J0cq3sUL3")
    End Function
    Friend Shared Function sI0Apw4Kejx4q8O5r7n(ByVal table As Object) As String
        Return Hidden("sI0Apw4Kejx4q8O5r7n")
    End Function
    Friend Shared Function ujv3rIiEipEuip3VHb7(ByVal table As Object) As String
        Return Hidden("ujv3rIiEipEuip3VHb7")
    End Function
    Friend Shared Function uqWO1IhWiVnwy4efd62(ByVal table As Object) As String
        Return Hidden("uqWO1IhWiVnwy4efd62")
    End Function
    Friend Shared Function x6XyukX64d8JpaLD5E6(ByVal table As Object) As String
        Return Hidden("x6XyukX64d8JpaLD5E6")
    End Function
    Friend Shared Function y2FWgujaYK7FAUlYV3(ByVal table As Object) As String
        Return Hidden("y2FWgujaYK7FAUlYV3")
    End Function
    Friend Shared Function y5CLBgpnF4KC9N4Pn33(ByVal table As Object) As String
        Return Hidden("y5CLBgpnF4KC9N4Pn33")
    End Function
    Friend Shared Function y7QTWRCIgBMXq93kex(ByVal table As Object) As String
        Return Hidden("y7QTWRCIgBMXq93kex")
    End Function
    Friend Shared Function yCcagUssiopbb8PbBw1(ByVal table As Object) As String
        Return Hidden("yCcagUssiopbb8PbBw1")
    End Function
    Friend Shared Function z1Uzv8NWXzxXkbs7Sc2(ByVal table As Object) As String
        Return Hidden("z1Uzv8NWXzxXkbs7Sc2")
    End Function
    Friend Shared Function zig5YZsDidLLOajnf58(ByVal table As Object) As String
        Return Hidden("zig5YZsDidLLOajnf58")
    End Function
End Class
