' Spreadsheet-style worksheet functions on the partial FSet class: joining text with a separator,
' turning Chinese text into pinyin initials, choosing between two values, and plain or conditional
' sums, averages and counts. Each takes a ParamArray of Object and reads items as strings, and
' many pass items through ClassifyLiteral before using them. Most functions stop one element short
' of the end of args, so the final element is never read as a value. Comparison texts come from
' ConstSet.mConst, and SUMIF hands conditions other than plain equality to a Calculator. Failures
' are turned into an empty string or 0 by On Error handlers rather than raised.
Imports Microsoft.International.Converters.PinYinConverter

Partial Public Class FSet
    ''' <summary>
    ''' 合并文字内容
    ''' </summary>
    ''' <param name="args">倒数第二个参数为间隔符,其前为各个欲合并的内容.如果某个内容为空,则不加合并符号</param>
    Public Function ESF_Combine(ByVal ParamArray args() As Object)
        ' Any runtime error, including an item that cannot become a String, jumps to err1 and
        ' yields "".
        On Error GoTo err1
        Dim i As Integer
        Dim m As Integer
        Dim argc As Integer
        Dim temps As String = ""
        Dim tempa As String
        Dim tempc As String
        Dim result As String

        result = ""
        tempa = ""
        tempc = ""

        If Not IsArray(args) Then Return ""

        ' UBound is one less than the item count, so m < 1 means at most one element, which gives
        ' "".
        m = UBound(args)
        If m < 1 Then Return ""

        ' With exactly two elements, the first is returned alone after ClassifyLiteral, and no
        ' separator is involved.
        If m < 2 Then
            temps = args(0)
            ClassifyLiteral(temps)
            result = temps
            ESF_Combine = result
            Exit Function
        End If

        ' The separator is the second-to-last element, and the last element args(m) is never read.
        tempc = args(m - 1)
        ClassifyLiteral(tempc)

        ' Empty pieces are skipped so no doubled separator appears; e.g. ("a", "", "b", "-", x)
        ' gives m = 4, separator "-", and pieces 0..2 join to "a-b".
        For i = 0 To m - 2
            temps = args(i)
            ClassifyLiteral(temps)
            tempa = temps
            If Not tempa = "" Then
                If result = "" Then result = tempa Else result = result & tempc & tempa
            End If
        Next
        ESF_Combine = result
        Exit Function
err1:
        ESF_Combine = ""
    End Function
    ''' <summary>
    ''' 获取文字内容的拼音
    ''' </summary>
    ''' <param name="args">默认值为0。如果是普通文本,则直接转换为拼音格式;如果为大于0的数字,则转换相应数目的汉字。如其他文本,则保持原样不进行转换。只用于汉字转换</param>
    Public Function ESF_pinyin(ByVal ParamArray args() As Object)
        If Not IsArray(args) Then Return ""
        Dim temps As String = args(0)
        Dim m, numc As Integer
        Dim i As Integer
        Dim chinese, result, c, p As String
        ClassifyLiteral(temps)
        chinese = temps
        m = UBound(args)
        Dim argc As String
        ' The count in args(1) is read only when args has at least three elements; otherwise, or
        ' when it is not numeric, numc is 0.
        If m < 2 Then
            numc = 0
        Else
            argc = args(1)
            ClassifyLiteral(argc)
            If Not IsNumeric(argc) Then
                numc = 0
            Else
                numc = Int(argc)
            End If
        End If
        ' A count of 0 or less, or one longer than the text, becomes the full length. Only the
        ' first numc characters go into the result and the rest are dropped; e.g. "abcd" with
        ' count 2 yields only the two converted leading characters.
        If numc <= 0 Then numc = Len(chinese)
        If numc > Len(chinese) Then numc = Len(chinese)

        p = ""
        result = ""
        For i = 1 To numc
            Try
                p = Mid(chinese, i, 1)
                ' The GetChnPinyin table is checked first, and only characters it does not list go
                ' to ChineseChar, whose first reading is cut to its first letter.
                c = GetChnPinyin(p)
                If c = "" Then
                    Dim chnChar As New ChineseChar(CType(p, Char))

                    c = chnChar.Pinyins(0).ToString
                    If Not String.IsNullOrEmpty(c) Then
                        c = c.Substring(0, 1)
                    Else
                        c = p
                    End If
                End If
            Catch ex As Exception
                ' If any lookup step throws, the original character is appended unchanged.
                c = p
            End Try
            result = result & c
        Next

        Return result
    End Function
    ''' <summary>
    ''' Fixed pairs from ConstSet.mConst: when o equals one of the listed entries, the entry six
    ''' slots further on is returned. Any other character gives "", which makes ESF_pinyin fall back
    ''' to the ChineseChar library.
    ''' </summary>
    Private Shared Function GetChnPinyin(ByVal o As String) As String
        GetChnPinyin = ""
        If o = ConstSet.mConst(6770) Then
            GetChnPinyin = ConstSet.mConst(6776)
        ElseIf o = ConstSet.mConst(6782) Then
            GetChnPinyin = ConstSet.mConst(6788)
        ElseIf o = ConstSet.mConst(6794) Then
            GetChnPinyin = ConstSet.mConst(6800)
        ElseIf o = ConstSet.mConst(6806) Then
            GetChnPinyin = ConstSet.mConst(6812)
        ElseIf o = ConstSet.mConst(6818) Then
            GetChnPinyin = ConstSet.mConst(6824)
        ElseIf o = ConstSet.mConst(6830) Then
            GetChnPinyin = ConstSet.mConst(6836)
        ElseIf o = ConstSet.mConst(6842) Then
            GetChnPinyin = ConstSet.mConst(6848)
        ElseIf o = ConstSet.mConst(6854) Then
            GetChnPinyin = ConstSet.mConst(6860)
        End If
    End Function
    ''' <summary>
    ''' 根据第一个参数是否为真, 如果是,则返回第二个参数,如果不是,则返回第三个参数(只有两个参数时返回False)
    ''' </summary>
    Public Function IF1(ByVal ParamArray args() As Object)
        On Error GoTo err1
        Dim argc As Integer
        If Not IsArray(args) Then Return ""
        argc = UBound(args)
        ' Fewer than three elements give "".
        If argc <= 1 Then Return ""

        ' The condition holds when args(0) matches either of two constants after upper-casing,
        ' equals True, or equals a third constant, and OrElse stops at the first match. If the
        ' comparison with True cannot convert args(0), err1 returns "".
        If UCase(args(0)) = ConstSet.mConst(6880) OrElse UCase(args(0)) = ConstSet.mConst(6910) OrElse args(0) = True OrElse args(0) = ConstSet.mConst(6922) Then
            IF1 = args(1)
            Exit Function
        End If
        ' With exactly three elements there is no else value, so a false condition returns False.
        ' With four or more, args(2) is returned and later elements are unread.
        If argc = 2 Then
            Return False
        End If
        IF1 = args(2)
        Exit Function
err1:
        IF1 = ""
    End Function
    ''' <summary>
    ''' 求和, 但需要进行条件判断
    ''' </summary>
    ''' <param name="args">第一个参数为条件判断的范围, 第二个参数为条件,如">0" 第三个参数为求总和的范围</param>
    Public Function SUMIF(ByVal ParamArray args() As Object)
        Dim sif1 As String = ""
        Dim sif2 As String = ""
        Dim m As Integer
        Dim argc As Integer
        Dim positive As Boolean
        Dim muti As Integer
        Dim cc As New Calculator
        Dim tempif2 As String = ""
        On Error GoTo err1
        Dim i As Integer
        Dim sum As Double
        Dim temp1, temp2, tempc As String
        If Not IsArray(args) Then Return 0
        argc = UBound(args)
        ' The layout is range values, condition, summed values, then one trailing element, so at
        ' least four elements are needed.
        If argc < 3 Then Return 0
        ' This rejects an even UBound, i.e. an odd element count, so both ranges have equal
        ' length; e.g. six elements give argc = 5, both sides 2, and m = 2.
        If (argc \ 2) <> ((argc - 1) \ 2) Then Return 0

        ' With m = 2, args(0) and args(1) are tested, args(2) is the condition, args(3) and
        ' args(4) are summed, and args(5) is not read.
        m = argc \ 2
        sif2 = args(m)
        positive = False

        ' A condition containing none of three constants is matched by plain string equality. A
        ' condition starting with mConst(6946) is matched the same way once that first character
        ' is stripped.
        If Not (InStr(sif2, ConstSet.mConst(6928)) > 0 Or InStr(sif2, ConstSet.mConst(6934)) > 0 Or InStr(sif2, ConstSet.mConst(6940)) > 0) Then
            positive = True
        ElseIf Left(sif2, 1) = ConstSet.mConst(6946) Then
            sif2 = Mid(sif2, 2)
            positive = True
        End If
        If Not positive Then
            If InStr(sif2, ConstSet.mConst(6952)) > 0 Then sif2 = Replace(sif2, ConstSet.mConst(6960), ConstSet.mConst(6968))

            ' The leading comparison part is split off: one of three two-character constants
            ' leaves the operand from position 3, otherwise one character is taken. A
            ' one-character condition leaves sif1 and tempif2 empty and sif2 unchanged.
            If Len(sif2) > 2 Then
                sif1 = Left(sif2, 2)
                If sif1 = ConstSet.mConst(6974) Or sif1 = ConstSet.mConst(6982) Or sif1 = ConstSet.mConst(6990) Then
                    tempif2 = Mid(sif2, 3)
                Else
                    sif1 = Left(sif2, 1)
                    tempif2 = Mid(sif2, 2)
                End If
            ElseIf Len(sif2) = 2 Then
                sif1 = Left(sif2, 1)
                tempif2 = Mid(sif2, 2)
            End If
            If (Not IsNumeric(tempif2)) And Not tempif2 = "" Then
                If Left(tempif2, 1) <> ConstSet.mConst(6998) Then
                    ' A text operand that ReadToken returns unchanged is wrapped in mConst(7004)
                    ' and mConst(7010), so the Calculator reads it as one value.
                    If tempif2 = cc.ReadToken(tempif2, 1, muti) Then
                        tempif2 = ConstSet.mConst(7004) & tempif2 & ConstSet.mConst(7010)
                        sif2 = sif1 & tempif2
                    End If
                End If
            End If
        End If
        For i = 0 To m - 1
            temp1 = ""
            tempc = 0
            temp1 = args(i)
            tempc = args(m + i + 1)
            ' From here errors no longer reach err1: a failing statement in the loop is skipped
            ' and the loop carries on.
            On Error Resume Next
            If positive Then
                ' Equality mode compares the range text directly with the condition and converts
                ' the paired value as SUM does: numbers are kept, two constants map to 1 and 0,
                ' and other text is kept only if ClassifyLiteral returns 1.
                If temp1 = sif2 Then
                    If IsNumeric(tempc) Then
                    ElseIf Trim(UCase(tempc)) = ConstSet.mConst(7016) Then
                        tempc = 1
                    ElseIf Trim(UCase(tempc)) = ConstSet.mConst(7028) Then
                        tempc = 0
                    ElseIf ClassifyLiteral(tempc) <> 1 Then
                        tempc = args(m + i + 1)
                    End If
                    If IsNumeric(tempc) Then sum = sum + tempc
                End If
            Else
                ' Non-numeric, non-empty range text is wrapped in constants so the Calculator
                ' reads it as one value before the condition is appended.
                If (Not IsNumeric(temp1)) And Not temp1 = "" Then
                    temp1 = ConstSet.mConst(7042) & temp1 & ConstSet.mConst(7048)
                End If
                ' The range value followed by the condition, such as "5>0", is evaluated by the
                ' Calculator. It counts as met only when its upper-cased result equals
                ' mConst(7054).
                temp2 = cc.Calculate(temp1 & sif2, 4, False)
                If UCase(temp2) = ConstSet.mConst(7054) Then
                    If IsNumeric(tempc) Then
                    ElseIf Trim(UCase(tempc)) = ConstSet.mConst(7066) Then
                        tempc = 1
                    ElseIf Trim(UCase(tempc)) = ConstSet.mConst(7078) Then
                        tempc = 0
                    ElseIf ClassifyLiteral(tempc) <> 1 Then
                        tempc = args(m + i + 1)
                    End If
                    If IsNumeric(tempc) Then sum = sum + tempc
                End If
            End If
        Next
        If Not IsNumeric(sum) Then sum = 0
        SUMIF = sum
Lex1:
        ' Both the normal path and err1 end here, so the Calculator reference is released on
        ' either path.
        cc = Nothing
        Exit Function
err1:
        SUMIF = 0
        Resume Lex1
    End Function
    ''' <summary>
    ''' 返回参数中所有数值的和. 只包含数值.
    ''' </summary>
    ''' <param name="args">参数</param>
    Public Function SUM(ByVal ParamArray args() As Object)
        On Error GoTo err1
        Dim m, i As Integer
        Dim result As Double
        Dim temp As String
        m = UBound(args)
        result = 0
        ' The loop stops at m - 1, so the last element is not summed; an empty args gives m = -1
        ' and a total of 0.
        For i = 0 To m - 1
            temp = args(i)
            ' Numeric text is kept, and two constants map to 1 and 0. Other text is kept only when
            ' ClassifyLiteral returns 1; otherwise it is restored to the original item, which is
            ' then skipped unless numeric.
            If IsNumeric(temp) Then
            ElseIf Trim(UCase(temp)) = ConstSet.mConst(7092) Then
                temp = 1
            ElseIf Trim(UCase(temp)) = ConstSet.mConst(7104) Then
                temp = 0
            ElseIf ClassifyLiteral(temp) <> 1 Then
                temp = args(i)
            End If
            If IsNumeric(temp) Then
                result = result + temp
            End If
        Next
        If Not IsNumeric(result) Then result = 0
        SUM = result
        ' A negative total is returned as text wrapped in two constants, not as a Double; e.g.
        ' "3", "-5" and a trailing element give -2, which comes back wrapped.
        If IsNumeric(result) AndAlso result < 0 Then SUM = ConstSet.mConst(7118) & result & ConstSet.mConst(7124)
        Exit Function
err1:
        Return 0
    End Function
    ''' <summary>
    ''' 返回参数中所有数值的平均数. 只包含数值
    ''' </summary>
    ''' <param name="args">参数</param>
    Public Function AVERAGE(ByVal ParamArray args() As Object)
        On Error GoTo err1
        Dim m, i As Integer
        Dim result As Double
        Dim temp As String
        Dim c As Integer
        m = UBound(args)
        result = 0
        c = 0
        For i = 0 To m - 1
            temp = args(i)
            ' Unlike AVERAGEA, the two constants are not mapped. Only numeric text, and text for
            ' which ClassifyLiteral returns 1, add to both the total and the divisor.
            If IsNumeric(temp) Then
                result = result + temp
                c = c + 1
            ElseIf ClassifyLiteral(temp) = 1 Then
                result = result + temp
                c = c + 1
            End If
        Next
        ' When no values are counted, the result is 0 rather than a division by zero; e.g. "2",
        ' "4" and a trailing element give 6 / 2 = 3.
        If c > 0 Then
            AVERAGE = result / c
        Else
            AVERAGE = 0
        End If
        Exit Function
err1:
        Return 0
    End Function
    ''' <summary>
    ''' 返回参数中所有数值的平均数. 能包含文本
    ''' </summary>
    ''' <param name="args">参数</param>
    Public Function AVERAGEA(ByVal ParamArray args() As Object)
        On Error GoTo err1
        Dim m, i As Integer
        Dim result As Double
        Dim temp As String
        Dim c As Integer
        m = UBound(args)
        result = 0
        c = 0
        For i = 0 To m - 1
            temp = args(i)
            ' Items are converted as in SUM, and every item still numeric afterwards adds to the
            ' divisor c, so the mapped constants count as values of 1 or 0.
            If IsNumeric(temp) Then
            ElseIf Trim(UCase(temp)) = ConstSet.mConst(7130) Then
                temp = 1
            ElseIf Trim(UCase(temp)) = ConstSet.mConst(7142) Then
                temp = 0
            ElseIf ClassifyLiteral(temp) <> 1 Then
                temp = args(i)
            End If
            If IsNumeric(temp) Then
                result = result + temp
                c = c + 1
            End If
        Next
        If c > 0 Then
            AVERAGEA = result / c
        Else
            AVERAGEA = 0
        End If
        Exit Function
err1:
        Return 0
    End Function
    ''' <summary>
    ''' 返回数字参数的个数. 它只计算数值的个数
    ''' </summary>
    ''' <param name="args">参数</param>
    Public Function COUNT(ByVal ParamArray args() As Object)
        On Error GoTo err1
        Dim m, i As Integer
        Dim result As Integer
        Dim temp As String
        m = UBound(args)
        result = 0
        For i = 0 To m - 1
            temp = args(i)
            ' Counts the same items AVERAGE would include, without converting any of them.
            If IsNumeric(temp) Then
                result = result + 1
            ElseIf ClassifyLiteral(temp) = 1 Then
                result = result + 1
            End If
        Next
        COUNT = result
        Exit Function
err1:
        COUNT = 0
    End Function
    ''' <summary>
    ''' 返回非空单元格的个数. 计算时将包含文本.
    ''' </summary>
    ''' <param name="args">参数</param>
    Public Function COUNTA(ByVal ParamArray args() As Object)
        On Error GoTo err1
        Dim m, i As Integer
        Dim result As Integer
        Dim temp As String
        m = UBound(args)
        result = 0
        For i = 0 To m - 1
            temp = args(i)
            ' Every non-empty item counts, numeric or not. A Nothing item also compares equal to
            ' "" in VB, so it is not counted.
            If Not temp = "" Then result = result + 1
        Next
        COUNTA = result
        Exit Function
err1:
        COUNTA = 0
    End Function
End Class
