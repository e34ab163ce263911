''' <summary>
''' Holds two key constants and wraps DBHelper.Encrypt3 and Decrypt3, so callers pass a message or
''' cipher with a key; RandomStr builds random alphanumeric strings.
''' </summary>
Module ModEncrypt
    '注意以下参数对应 sql 脚本 us_ins_admin_prj 插入的密码以及微件系统域驱动的密码
    Public Const cstLoginInfoKey As String = "<LOGIN_INFO_KEY>"
    Public Const cstSessionInfoKey As String = "<SESSION_INFO_KEY>"


    Public Function EncryptMessage(ByVal message As String, ByVal key As String) As String
        Return ES_Pub_Functions.DBHelper.Encrypt3(message, key)
    End Function

    Public Function DecryptMessage(ByVal cipher As String, ByVal key As String) As String
        Dim ReturnValue As String
        ReturnValue = ES_Pub_Functions.DBHelper.Decrypt3(cipher, key)
        Return ReturnValue
    End Function

    Function RandomStr(l As Integer) As String

        Dim s, c As String
        c = ""
        Dim n As Integer
        Randomize()

        While Len(c) < l
            ' Rnd() * 74 + 48 spans 48 to 122 after CInt rounds; only codes for 0-9, A-Z and a-z
            ' are kept, so the loop repeats until l characters exist.
            n = CInt(Rnd() * 74) + 48

            If (n >= 48 And n <= 57) Or (n >= 65 And n <= 90) Or (n >= 97 And n <= 122) Then
                c = c & ChrW(n)
            End If
        End While

        s = c

        RandomStr = s

    End Function

End Module
