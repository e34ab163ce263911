''' <summary>
''' Shared helpers for a formula evaluator: pipe-framed lists of function names, delimiters and
''' operators, integer codes for value kinds and results, and routines that read literals, turn
''' values into numbers, round, and keep a sorted list. TryConvertToNumber first lets
''' ClassifyLiteral strip quote or hash wrappers in place, then falls back to ToSerialDate for date
''' text. ToBooleanNumber also relies on ClassifyLiteral rewriting its argument. ClassifyLiteral,
''' TryConvertToNumber and InsertSorted change the caller's argument through ByRef.
''' </summary>
Module FormulaFunctions
    ''函数定义
    Public Const FunctionNames As String = "|ESF_NewId|ESF_GETFLDVALUE|ESF_mnyToCap|ESF_mnyToUSCap|ESF_Combine|ESF_pinyin|ESF_Base64|TimeValue|Value|Or1|And1|DateDif|Mod1|Floor1|ReplaceB|Replace1|REPT|CONCATENATE|EXACT|FIND|FINDB|SUM|COUNT|COUNTA|IF1|AVERAGE|AVERAGEA|MAX|MAXA|MIN|MINA|CEILING|SUMIF|TODAY|COUNTIF|PMT1|SQRT|DATEVALUE1|DAYS360|EDATE|EOMONTH|YEARFRAC|BIN2DEC|BIN2HEX|BIN2OCT|COMPLEX|DEC2BIN|ROUNDUP|ROUND1|ROUNDDOWN|TEXT|WEEKNUM|LARGE|SMALL|SUMPRODUCT|ISBLANK|NETWORKDAYS|RAND|YEAR1|MONTH1|DAY1|TRUNC|RANDBETWEEN|ISERROR|RANK|SUMIFS|SUBSTITUTE|DOLLAR|IFS|TEXTJOIN|LEFT1|LENB|AVERAGEIF|IFERROR|PHONETIC|RIGHTB|LEFTB|CHOOSE|MID1|ABS|ISERR|QUOTIENT|VLOOKUP|PI|ISNUMBER|ACOS|POWER|SIN|COS|ENCODEURL|"

    ''' <summary>
    ''' Each token is framed by | on both sides, including the first and last, and the list holds a
    ''' single space as a token; the two-character operators appear beside their one-character
    ''' parts.
    ''' </summary>
    Public Const Delimiters As String = "|(|)|,|+|-|/|\|*|=|>|<|&|%|^|>=|<=|<>| |"
    Public Const ComparisonOperators As String = "|+|-|/|\|*|=|>|<|&|%|^|>=|<=|<>|"

    Public Const ArithmeticOperators As String = "|+|-|/|\|*|%|^|"

    '  参数常数的属性
    Public Const KindNumber As Integer = 1

    Public Const KindText As Integer = 2



    Public Const KindDate As Integer = 3

    Public Const KindBoolean As Integer = 4

    Public Const KindError As Integer = 5

    Public Const ResultNone As Integer = 0

    Public Const ResultTrue As Integer = 1

    Public Const ResultFalse As Integer = 2


#Region "根据参数的串的内容，判断参数的类型"
    '        '返回值
    '        0  常数是无效的
    '        1  数字
    '        2  日期
    '        3  字符串
    '        p 是需要常数的值
    ' 返回判断结果
    Public Function ClassifyLiteral(ByRef p As Object) As Integer
        Dim str_temp As String
        Dim nResult As Integer
        If p = "" Or Len(p) < 2 Then
            ClassifyLiteral = 0
            Exit Function
        End If

        ' A quoted literal is always unwrapped into p, so "12" comes back as the text 12 with code
        ' 1. Doubled quotes are collapsed only when the content is neither numeric nor a date.
        If Left(p, 1) = """" And Right(p, 1) = """" Then
            str_temp = Mid(p, 2, Len(p) - 2)
            If IsNumeric(str_temp) Then
                nResult = 1
            Else
                If IsDate(str_temp) Then
                    nResult = 2
                Else
                    nResult = 3
                    '替换掉特殊的需要转义的连续的双引号，转义成只有一个双引号
                    str_temp = Replace(str_temp, """""", """")
                End If
            End If
            p = str_temp
        ElseIf Left(p, 1) = "#" And Right(p, 1) = "#" Then
            '日期形式
            str_temp = Mid(p, 2, Len(p) - 2)
            ' A #...# literal that is not a valid date keeps code 0 and leaves p unchanged.
            If IsDate(str_temp) Then
                nResult = 2
                p = CDate(str_temp)
            End If
        End If
        ClassifyLiteral = nResult

    End Function

    'p 是输入的需要判断的值
    '返回 逻辑判断True  False
    Public Function TryConvertToNumber(ByRef p As Object) As Boolean
        Dim boolResult As Boolean = True

        If IsNumeric(p) Then
        Else

            Dim nFlag As Integer = FormulaFunctions.ClassifyLiteral(p)

            ' When the code is 1, p already holds the unquoted numeric text and the result stays
            ' True. A #date# literal comes back as a Date, so IsDate then sends it to
            ' ToSerialDate.
            If nFlag <> 1 Then
                If IsDate(p) Then
                    p = ToSerialDate(p)
                Else
                    boolResult = False
                End If

            End If
        End If

        TryConvertToNumber = boolResult

    End Function


    '日期计算，输入日期时间类型的变量，返回double
    Public Function ToSerialDate(ByVal p As String) As Double
        Const csSecond As Long = 1000
        Const csMinute As Long = 60 * csSecond
        Const csHour As Long = 60 * csMinute
        Const csDay As Long = 24 * csHour
        Dim nHour As Integer
        Dim nMinute As Integer
        Dim nSecond As Integer
        Dim nDay As Double
        Dim nDate As Date
        If Not IsDate(p) Then
            ToSerialDate = 0
            Exit Function
        End If
        nDate = CDate(p)
        ' Counts whole days from 1/1/1900 and adds 2. For 3/1/1900 12:00 this is 59 + 2 = 61, plus
        ' 43200000 / 86400000 = 0.5, giving 61.5.
        nDay = DateDiff("d", #1/1/1900#, nDate) + 2
        nHour = Hour(nDate)
        nMinute = Minute(nDate)
        nSecond = Second(nDate)
        ' A date part of 1/1/1900 yields 2, which is zeroed. Midnight on that day returns 0, and
        ' 06:00 on that day returns 0.25.
        If nDay = 2 And nHour = 0 And nMinute = 0 And nSecond = 0 Then
            ToSerialDate = 0
        Else
            If nDay = 2 Then nDay = 0
            Dim nValueMonitor As Double
            ' The time fraction is rounded to ten decimals through Format and converted back to
            ' Double on assignment.
            nValueMonitor = Format(CDbl(nHour * csHour + nMinute * csMinute + nSecond * csSecond) / csDay, "0.0000000000")
            ToSerialDate = nDay + nValueMonitor
        End If

    End Function
#End Region

    ''' <summary>
    ''' 输入正负数，返回正负号
    ''' </summary>
    ''' <param name="p">带正负的数字</param>
    ''' <returns>正返回1，负返回-1，零返回0</returns>
    ''' <remarks></remarks>
    Public Function Sign(ByVal p As Object) As Object
        Dim nReturn As Integer = 0
        If CDbl(p) > 0 Then
            nReturn = 1
        ElseIf CDbl(p) < 0 Then
            nReturn = -1
        End If
        ' The Integer result is returned boxed as Object.
        Return nReturn

    End Function
    '  四舍五入到指定的小数位数
    Friend Function RoundToPlaces(ByVal p As Double, ByVal nDigits As Integer) As Object

        Dim bMark As Boolean = False

        Dim nM As Integer = 1
        Dim i As Integer
        Dim nTmp As Double
        ' Rounds half away from zero. The sign is removed, the value is scaled by 10^nDigits, 0.5
        ' is added and Int is applied, then the sign is restored: 1.25 with 1 digit gives 13 / 10
        ' = 1.3, and -1.25 gives -1.3. An nDigits of 0 or less rounds to a whole number.
        If p < 0 Then
            bMark = True
            p = -1 * p
        End If
        For i = 1 To nDigits
            nM = nM * 10
        Next

        nTmp = Int(nM * p + 0.5)
        p = nTmp / nM
        If bMark Then
            p = -1 * p
        End If
        Return p
    End Function

    '按升序插入
    Public Sub InsertSorted(ByRef p As Collection, ByVal dValue As Double)
        Dim nLeft As Integer
        Dim nRight As Integer

        Dim nMiddle As Integer
        Dim nIndex As Integer
        Dim nReturn As Integer

        Dim cnValueIndex As Object

        nReturn = p.Count
        If nReturn = 0 Then
            nIndex = 0
        Else

            ' The Collection is 1-based and assumed ascending. Values below the first item go in
            ' front, and values at or above the last item are appended.
            cnValueIndex = p(1)
            If (dValue) < cnValueIndex Then
                nIndex = 1
            Else
                cnValueIndex = p(nReturn)
                If (dValue) >= cnValueIndex Then
                    nIndex = 0
                Else
                    nLeft = 1
                    nRight = nReturn

                    ' Holds p(nLeft) < dValue <= p(nRight) until the two are adjacent, then
                    ' inserts before nRight. For [1,3,5] with 4: mid 2 holds 3, which is less than
                    ' 4, so nLeft becomes 2, and 4 goes before index 3.
                    Do While nRight > nLeft + 1
                        nMiddle = (nRight + nLeft) \ 2

                        cnValueIndex = p(nMiddle)
                        If (dValue) > cnValueIndex Then
                            nLeft = nMiddle
                        Else
                            nRight = nMiddle
                        End If
                    Loop

                    nIndex = nRight
                End If
            End If

        End If

        If nIndex = 0 Then
            ' The key is "a" plus the count before adding, so successive adds get keys a0, a1, a2
            ' and so on.
            p.Add(dValue, "a" & (p.Count))
        Else
            p.Add(dValue, "a" & (p.Count), nIndex)
        End If
    End Sub
#Region "其他函数定义"



    Public Function ToBooleanNumber(p As Object) As Double
        Dim nRes As Double = 0
        If IsNumeric(p) Then
            nRes = p
        Else
            ' TRUE and FALSE match ignoring case and surrounding spaces. A quoted numeric literal
            ' is unwrapped by ClassifyLiteral and converted. Any other input yields 0.
            If Trim(UCase(p)) = "TRUE" Then
                nRes = 1
            ElseIf Trim(UCase(p)) = "FALSE" Then
                nRes = 0
            ElseIf ClassifyLiteral(p) = 1 Then
                nRes = p
            End If
        End If

        Return nRes
    End Function
#End Region

End Module
