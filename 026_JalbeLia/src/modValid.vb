''' <summary>
''' Cleans and validates user-entered names. PureString strips listed punctuation, spaces and
''' control characters, and CheckBlankTextBox applies it to an enabled, visible text box before
''' rejecting an empty entry with a message. Valid_ObjName rejects names containing characters from
''' cstInValidChar, names over 256 width units and reserved words found in g_arrPreservedWord.
''' Valid_TableName adds length and ES_, _WI and _BAK rules on top. Both validators return False
''' with the reason in their ByRef message argument.
''' </summary>
Module modValid

    ''' <summary>
    ''' 去掉不可见字符,不能用"'
    ''' </summary>
    ''' <param name="oldString"></param>
    ''' <param name="invalidChars"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PureString(ByVal oldString As String, Optional ByVal invalidChars As String = "") As String
        Dim i As Integer

        Dim sResult As String
        Dim ch_length As Integer
        Dim tmpCh As String
        sResult = ""
        ' An empty invalidChars selects this module's cstInValidChar, so punctuation removal
        ' cannot be switched off. Spaces are always dropped, e.g. "a b(c)" gives "abc".
        If invalidChars = "" Then
            invalidChars = cstInValidChar
        End If
        ch_length = Len(oldString)
        For i = 1 To ch_length
            tmpCh = Mid(oldString, i, 1)
            If InStr(1, invalidChars, tmpCh) = 0 And tmpCh <> " " Then sResult = sResult & tmpCh
        Next

        PureString = ClearObjName(sResult)
    End Function
    ''' <summary>
    ''' Trims, then removes backspace, tab, LF and CR anywhere in the name.
    ''' </summary>
    Public Function ClearObjName(ByVal name As String) As String
        ClearObjName = Replace(Replace(Replace(Replace(Trim(name), Chr(8), ""), vbTab, ""), vbLf, ""), vbCr, "")
    End Function

    ''' <summary>
    ''' 检查表名
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="errMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Valid_TableName(ByVal name As String, ByRef errMsg As String) As Boolean
        Dim bOK As Boolean
        Dim t_str As String
        Valid_TableName = False
        bOK = Valid_ObjName(name, errMsg)
        If bOK = False Then
            Exit Function
        End If
        t_str = UCase(name)

        ' The short-name test comes first, so any name of three characters or fewer passes,
        ' including "ES_". By contrast "es_log" becomes "ES_LOG" and is rejected for the prefix.
        If Len(t_str) <= 3 Then '长度小于三，肯定未以ES开头
            Valid_TableName = True
        ElseIf Len(t_str) > 31 Then
            errMsg = ResourceControl.LoadResString("R76", "表名的长度不能超过31")
        ElseIf Left(t_str, 3) = "ES_" Then
            errMsg = ResourceControl.LoadResString("R70", "您自己定义的表名请不要以 ES_开头，以免和系统表重名")
        ElseIf Right(t_str, 3) = "_WI" Or Right(t_str, 4) = "_BAK" Then
            errMsg = ResourceControl.LoadResString("R71", "您自己定义的表名请不要以 _wi 或 _bak 结尾，以免和系统表重名")
        Else
            Valid_TableName = True
        End If
    End Function
#Region "检查对象命名是否合法"
    '因为以下字符应用在路径名中时将会产生问题所以在命名时禁止使用以下字符
    Public Const cstInValidChar As String = "%^&*()+\=-:'<>?;[]{}/.,"""
    '检查对象的名字是否合法
    Public Function Valid_ObjName(ByVal name As String, ByRef errDesc As String) As Boolean
        Dim i As Integer
        Dim tmp_Char As String
        Dim il_len_of_special As Integer
        Dim il_len As Integer
        il_len = Len(name)
        For i = 1 To il_len
            tmp_Char = Mid(name, i, 1)
            If InStr(1, cstInValidChar, tmp_Char) > 0 Then
                errDesc = ErrorControl.ErrMsg(ErrorControl.errs.bs_NAME_HAS_INVALID_CHAR_Num, name, tmp_Char)
                Exit Function
            End If

            ' Characters above code 255 count twice, so 129 such characters (258 units) are
            ' rejected while 256 ASCII characters pass.
            If AscW(tmp_Char) > 255 Or AscW(tmp_Char) < 0 Then
                il_len_of_special = il_len_of_special + 2
            Else
                il_len_of_special = il_len_of_special + 1
            End If
        Next
        '检查是否超过256个字符
        If il_len_of_special > 256 Then

            errDesc = ErrorControl.ErrMsg(ErrorControl.errs.DES_NAME_TOO_LONG_Num, name)
            Exit Function
        End If
        '检查名称中是否包含保留字
        If Valid_NameIsPw(name) = True Then
            errDesc = ErrorControl.ErrMsg(ErrorControl.errs.bs_NAME_IS_PW_Num, name)
            Exit Function
        End If

        ' Reached only when every check passes. Earlier exits leave the default False.
        Valid_ObjName = True
    End Function

    Public g_arrPreservedWord(25) As String
    ''' <summary>
    '''  检查objName是否是保留字
    ''' </summary>
    ''' <param name="objName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Valid_NameIsPw(ByVal objName As String) As Boolean
        Dim k As Integer
        Valid_NameIsPw = False

        For k = 0 To 25

            ' Each of the 26 entries is searched case-insensitively for the trimmed name between
            ' slashes, so an entry "/SELECT/FROM/" makes "from" reserved.
            If InStr(1, UCase(g_arrPreservedWord(k)), "/" & UCase(Trim(objName)) & "/") > 0 Then
                Valid_NameIsPw = True
                Exit Function
            End If
        Next

    End Function

#End Region '检查对象命名是否合法
    Public Function CheckBlankTextBox(ByVal txt As MetroFramework.Controls.MetroTextBox, ByVal ctlName As String) As Boolean

        Dim bNeedClear As Boolean

        ' A disabled or hidden box keeps its text and never gets focus, so whitespace-only text
        ' there counts as filled.
        If txt.Enabled = True AndAlso txt.Visible = True Then
            bNeedClear = True
        End If

        If bNeedClear Then
            txt.Text = PureString(txt.Text)
        End If
        If txt.Text = "" Then
            ' Both ASCII and full-width colons are stripped from ctlName before it is appended to
            ' the prompt.
            ErrorControl.EchoMsg(ResourceControl.LoadResString("R72", "请输入") + ctlName.Replace(":", "").Replace("：", ""))
            If bNeedClear Then txt.Focus()

            Return False
        End If

        Return True
    End Function
End Module
