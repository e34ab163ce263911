' Cleans and checks names typed by users. Characters are removed from strings, and names are
' rejected if they contain a character from cstInValidChar, exceed 256 byte units or match a
' reserved word. Tables also have prefix and suffix rules. g_arrPreservedWord must be filled
' before Valid_ObjName runs.
Option Compare Text
Option Explicit On

Module modValid
    Public Const cstInValidChar As String = "%^&*()+\=-:'<>?;[]{}/.,"""
    Public g_arrPreservedWord(25) As String
    ' Summary:
    '     去除字符串中的双引号单引号逗号语句结尾符;对象分隔符
    ' 参数：
    '   oldString:对象名称
    '   invalidChars:需要清除的字符
    'Returns:
    '     去除空格,双引号后的字符串
    Public Function PureString(ByVal oldString As String, _
                         Optional ByVal invalidChars As String = "") As String
        Dim i As Integer
        Dim lenString As Integer
        Dim RetStr As String
        Dim c As String
        Dim newString As String

        newString = ""
        ' With no invalidChars, only ";" is removed. Example: " a;b " becomes "ab" after trimming.
        If invalidChars = "" Then
            invalidChars = ""
        End If
        lenString = Len(oldString)
        For i = 1 To lenString
            c = Mid(oldString, i, 1)
            If InStr(1, invalidChars, c, 1) = 0 And c <> ";" Then
                newString = newString + c
            End If
        Next
        RetStr = ClearObjName(newString)
        PureString = RetStr
    End Function
    Public Function ClearObjName(ByVal name As String) As String
        Dim RetStr As String
        RetStr = Trim(name)
        RetStr = Replace(RetStr, vbCr, "", 1, , vbTextCompare)
        RetStr = Replace(RetStr, vbLf, "", 1, , vbTextCompare)
        RetStr = Replace(RetStr, vbCrLf, "", 1, , vbTextCompare)
        RetStr = Replace(RetStr, vbTab, "", 1, , vbTextCompare)
        ClearObjName = RetStr
    End Function
    Public Function Valid_TableName(ByVal name As String, ByRef errMsg As String) As Boolean
        Dim RetV As Boolean, sTmp As String
        Valid_TableName = False
        RetV = Valid_ObjName(name, errMsg)
        If Not RetV Then Exit Function
        sTmp = UCase(name)
        ' Names of three characters or fewer skip the prefix and suffix checks.
        If Len(sTmp) <= 3 Then
            Valid_TableName = True
            Exit Function
        End If
        If Left(sTmp, 3) = "T0_" Then
            errMsg = ResourceControl.LoadResString(errMsg_ItemCanntPrefix, _
                                      "T0_")
            Exit Function
        End If
        ' Option Compare Text makes these comparisons ignore case, so the upper-cased name still
        ' matches "Disk".
        If Right(sTmp, 3) = "$$$" Or Right(sTmp, 4) = "Disk" Then
            errMsg = ResourceControl.LoadResString(errMsg_ItemCanntPrefix, _
                                      "$$$, Disk")
            Exit Function
        End If
        Valid_TableName = True
    End Function
    ' Summary:
    '     检查对象名合法性
    ' 参数：
    '     name:对象名
    '     errDesc:返回错误信息
    ' Returns:
    '     合法为True,否则为False
    Public Function Valid_ObjName(ByVal name As String, ByRef errDesc As String) As Boolean
        Dim i As Integer
        Dim j As Integer
        For i = 1 To Len(name)
            Dim s As String
            s = Mid(name, i, 1)
            If InStr(1, cstInValidChar, s, 1) > 0 Then
                errDesc = ErrorControl.ErrMsg(100, name, s)
                Exit Function
            Else
                ' A character outside 0 to 255 counts as two units. Example: 100 CJK characters
                ' plus 60 ASCII characters make 260, which is rejected.
                If AscW(s) > 255 Or AscW(s) < 0 Then
                    j = j + 2
                Else
                    j = j + 1
                End If
            End If
        Next
        If j > 256 Then
            errDesc = ErrorControl.ErrMsg(51, name)
            Exit Function
        End If
        If Valid_NameIsPw(name) Then
            errDesc = ErrorControl.ErrMsg(55, name)
            Exit Function
        End If
        Valid_ObjName = True
    End Function
    Private Function Valid_NameIsPw(ByVal objName As String) As Boolean
        Dim I As Integer
        Valid_NameIsPw = False
        For I = 0 To 25 Step 1
            ' The name is matched with a space on each side, ignoring case, so each entry must
            ' keep its words separated by spaces, with spaces at both ends.
            If InStr(1, UCase(g_arrPreservedWord(I)), " " + UCase(Trim(objName)) + " ", vbTextCompare) > 0 Then
                Valid_NameIsPw = True
                Exit Function
            End If
        Next
    End Function
    Public Function CheckBlankTextBox(ByVal txt As TextBox, ByVal ctlName As String) As Boolean
        Dim focusAfter As Boolean
        ' Only an enabled, visible box is cleaned with PureString and gets focus back. Any other
        ' box is tested as it stands.
        If txt.Enabled AndAlso txt.Visible Then
            focusAfter = True
        End If
        If focusAfter Then
            txt.Text = PureString(txt.Text)
        End If
        If txt.Text = "" Then
            Call ErrorControl.EchoMsg(ResourceControl.LoadResString(PromptText_txtCannotBlank, PromptText_txtCannotBlankExpl) + ctlName.Replace("*", "").Replace("：", ""))
            If focusAfter Then
                txt.Focus()
            End If
            CheckBlankTextBox = False
            Exit Function
        End If
        CheckBlankTextBox = True
    End Function
End Module
