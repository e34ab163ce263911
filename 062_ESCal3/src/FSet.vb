' Implements spreadsheet-style formula functions for a calculator. Most public functions take
' their arguments as a ParamArray of Object, coerce the values themselves, and signal failure by
' returning "", 0, Nothing or an error literal such as "#VALUE!" instead of throwing. Many of them
' first pass text arguments through FormulaFunctions.ClassifyLiteral. ESF_mnyToCap and FmtDbnum
' share one two-pass algorithm that spells an integer in capital Chinese numerals with place
' units, and TEXT hands [dbnum2] formats to FmtDbnum. IFERROR decides through ISERROR, VLOOKUP
' relies on GetBoolVal and Compare, and AVERAGEIF builds comparison expressions that a fresh
' Calculator evaluates.
Imports System.Text.RegularExpressions
Imports Microsoft.International.Converters.PinYinConverter

Partial Public Class FSet
    ''' <summary>
    ''' 数字金额转中文大写
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ESF_mnyToCap(ParamArray args() As Object) As String
        ' Turns the first argument into a capital Chinese money string with 元, 角 and 分 units. Text
        ' that IsNumeric rejects goes on only when FormulaFunctions.ClassifyLiteral returns 1;
        ' otherwise the function returns "".
        Dim mny1 As String = ""
        mny1 = CStr(args(0))
        If Not IsNumeric(mny1) Then
            If FormulaFunctions.ClassifyLiteral(mny1) <> 1 Then Return ""
        End If

        ' This CDbl runs before the Try block, so a failed conversion reaches the caller as an
        ' exception rather than as "".
        Dim mny As Double = CDbl(mny1)

        ' ch maps a digit 0..9 to its capital numeral; slot 10 is never filled or read.
        Dim ch As String() = New String(10) {}
        ch(0) = "零"
        ch(1) = "壹"
        ch(2) = "贰"
        ch(3) = "叁"
        ch(4) = "肆"
        ch(5) = "伍"
        ch(6) = "陆"
        ch(7) = "柒"
        ch(8) = "捌"
        ch(9) = "玖"

        ' unit(k) names the place k digits left of the units digit. 拾佰仟 repeat inside each group
        ' of four, with 万 at place 4 and 亿 at place 8. With 13 entries, at most 13 integer digits
        ' can be named.
        Dim unit As String() = New String(12) {}
        unit(0) = "元"
        unit(1) = "拾"
        unit(2) = "佰"
        unit(3) = "仟"
        unit(4) = "万"
        unit(5) = "拾"
        unit(6) = "佰"
        unit(7) = "仟"
        unit(8) = "亿"
        unit(9) = "拾"
        unit(10) = "佰"
        unit(11) = "仟"
        unit(12) = "万"

        Dim numD As String = ""

        Try
            ' An exact zero gets a fixed spelling with all three units; other inputs go through
            ' rounding first.
            If mny = 0 Then
                Return ch(0) & unit(0) & ch(0) & "角" & ch(0) & "分"
            End If
            Dim isNeg As Boolean = mny < 0
            mny = Math.Abs(mny)
            ' Rounding to cents comes before the split so that posi holds the two fraction digits
            ' as 0..99. Assigning to Integer rounds, so 1005.3 gives (1005.3 - 1005) * 100 =
            ' 29.99…, which becomes 30.
            mny = Math.Round(mny, 2)
            Dim dummy As Double = Int(mny)
            Dim posi As Integer = (mny - dummy) * 100
            Dim numI As String = Nothing
            If dummy <> 0 Then
                numI = CStr(dummy)
                Dim nlen As Integer = Len(numI)
                ' A 14th digit would have no entry in unit, so longer integers return "".
                If nlen > 13 Then Return ""

                ' The first pass fills one column per digit, counting from the right. Row 0 holds
                ' the digit, row 1 its numeral and row 2 its place unit. For "1005", column 0
                ' holds 5/伍/元 and column 3 holds 1/壹/仟.
                Dim dumpStr As String(,) = New String(3, 20) {}
                Dim cs As String = Nothing
                Dim index As Integer = -1
                For i As Integer = nlen - 1 To 0 Step -1
                    cs = numI.Substring(i, 1)
                    If cs <> "" Then
                        index += 1
                        ' 数值
                        dumpStr(0, index) = cs
                        ' 修正
                        dumpStr(1, index) = ch(CInt(cs))
                        ' 修正
                        dumpStr(2, index) = unit(index)
                    End If
                Next

                Dim cycleTimes As Integer = index
                numI = ""
                Dim token As Boolean = False
                index = -1
                ' The second pass runs from the most significant place. token records pending
                ' zeros, so a run of zeros emits a single 零 before the next nonzero digit. index
                ' remembers the last place written, so a group unit is added only once. Trace for
                ' 1005: 壹仟, then two zeros set token, then 5 adds 零伍元, giving 壹仟零伍元.
                For i As Integer = cycleTimes To 0 Step -1
                    Dim v As Integer = CInt(dumpStr(0, i))
                    If v = 0 Then
                        token = True
                        ' A zero at place 0, 4 or 8 still writes that group's unit 元, 万 or 亿,
                        ' unless the last written place is already a group boundary. For 1000000:
                        ' place 6 writes 壹佰, place 4 appends 万, and the remaining zeros are
                        ' skipped because index is 4. The result is 壹佰万.
                        If Not ((index = 0) Or (index = 4) Or (index = 8)) Then
                            If (i = 0) Or (i = 4) Or (i = 8) Then
                                numI = numI & unit(i)
                                index = i
                            End If
                        End If
                    Else
                        If token Then
                            numI &= ch(0) & dumpStr(1, i) & dumpStr(2, i)
                            token = False
                        Else
                            numI &= dumpStr(1, i) & dumpStr(2, i)
                        End If
                        index = i
                    End If
                Next
                ' When trailing zeros ended the integer part and place 0 was not the last place
                ' written, 元 is still missing. For 10000 the loop yields 壹万, and this line appends
                ' 元.
                If token And (index <> 0) Then numI &= unit(0)
            End If

            ' The ones digit of posi is 分 and the tens digit is 角. For 30: QQQ is 0 and jiao_fen
            ' is 3, giving 叁角整. For 0.5 with no integer part, the result is 伍角整 alone.
            Dim jiao_fen As Integer = posi
            Select Case jiao_fen
                Case 0
                    ' A whole amount gets 整 only when an integer part was written.
                    If numI <> "" Then numD = "整"
                Case Else
                    numD = ""
                    Dim QQQ As Integer = jiao_fen Mod 10
                    jiao_fen = jiao_fen \ 10
                    If QQQ = 0 Then
                        numD = "整"
                    Else
                        numD = ch(QQQ) & "分"
                    End If

                    If jiao_fen = 0 Then
                        If numI <> "" Then numD = "" & numD
                    Else
                        numD = ch(jiao_fen) & "角" & numD
                    End If
            End Select

            ' numI stays Nothing when the integer part is zero, and Nothing compares equal to "",
            ' so the fraction text then stands alone.
            If numI = "" Then
                numI = numD
            Else
                numI &= numD
            End If
            If isNeg And (numI <> "") Then
                numI = "" & numI
            End If
            ESF_mnyToCap = numI
        Catch e As Exception
            ESF_mnyToCap = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the English words for 1 through 99. The range check makes every other value,
    ''' including 0 and negatives, return "", so entry 0 is never returned.
    ''' </summary>
    Private Function DD_S(ByVal num As Integer) As String
        Dim strTmp As String() = New String(99) {}

        strTmp(0) = "zero"
        strTmp(1) = "one"
        strTmp(2) = "two"
        strTmp(3) = "three"
        strTmp(4) = "four"
        strTmp(5) = "five"
        strTmp(6) = "six"
        strTmp(7) = "seven"
        strTmp(8) = "eight"
        strTmp(9) = "nine"
        strTmp(10) = "ten"
        strTmp(11) = "eleven"
        strTmp(12) = "twelve"
        strTmp(13) = "thirteen"
        strTmp(14) = "fourteen"
        strTmp(15) = "fifteen"
        strTmp(16) = "sixteen"
        strTmp(17) = "seventeen"
        strTmp(18) = "eighteen"
        strTmp(19) = "nineteen"
        strTmp(20) = "twenty"
        strTmp(21) = "twenty one"
        strTmp(22) = "twenty two"
        strTmp(23) = "twenty three"
        strTmp(24) = "twenty four"
        strTmp(25) = "twenty five"
        strTmp(26) = "twenty six"
        strTmp(27) = "twenty seven"
        strTmp(28) = "twenty eight"
        strTmp(29) = "twenty nine"
        strTmp(30) = "thirty"
        strTmp(31) = "thirty one"
        strTmp(32) = "thirty two"
        strTmp(33) = "thirty three"
        strTmp(34) = "thirty four"
        strTmp(35) = "thirty five"
        strTmp(36) = "thirty six"
        strTmp(37) = "thirty seven"
        strTmp(38) = "thirty eight"
        strTmp(39) = "thirty nine"
        strTmp(40) = "forty"
        strTmp(41) = "forty one"
        strTmp(42) = "forty two"
        strTmp(43) = "forty three"
        strTmp(44) = "forty four"
        strTmp(45) = "forty five"
        strTmp(46) = "forty six"
        strTmp(47) = "forty seven"
        strTmp(48) = "forty eight"
        strTmp(49) = "forty nine"
        strTmp(50) = "fifty"
        strTmp(51) = "fifty one"
        strTmp(52) = "fifty two"
        strTmp(53) = "fifty three"
        strTmp(54) = "fifty four"
        strTmp(55) = "fifty five"
        strTmp(56) = "fifty six"
        strTmp(57) = "fifty seven"
        strTmp(58) = "fifty eight"
        strTmp(59) = "fifty nine"
        strTmp(60) = "sixty"
        strTmp(61) = "sixty one"
        strTmp(62) = "sixty two"
        strTmp(63) = "sixty three"
        strTmp(64) = "sixty four"
        strTmp(65) = "sixty five"
        strTmp(66) = "sixty six"
        strTmp(67) = "sixty seven"
        strTmp(68) = "sixty eight"
        strTmp(69) = "sixty nine"
        strTmp(70) = "seventy"
        strTmp(71) = "seventy one"
        strTmp(72) = "seventy two"
        strTmp(73) = "seventy three"
        strTmp(74) = "seventy four"
        strTmp(75) = "seventy five"
        strTmp(76) = "seventy six"
        strTmp(77) = "seventy seven"
        strTmp(78) = "seventy eight"
        strTmp(79) = "seventy nine"
        strTmp(80) = "eighty"
        strTmp(81) = "eighty one"
        strTmp(82) = "eighty two"
        strTmp(83) = "eighty three"
        strTmp(84) = "eighty four"
        strTmp(85) = "eighty five"
        strTmp(86) = "eighty six"
        strTmp(87) = "eighty seven"
        strTmp(88) = "eighty eight"
        strTmp(89) = "eighty nine"
        strTmp(90) = "ninety"
        strTmp(91) = "ninety one"
        strTmp(92) = "ninety two"
        strTmp(93) = "ninety three"
        strTmp(94) = "ninety four"
        strTmp(95) = "ninety five"
        strTmp(96) = "ninety six"
        strTmp(97) = "ninety seven"
        strTmp(98) = "ninety eight"
        strTmp(99) = "ninety nine"

        Dim retVal As String = ""

        If (num > 0 And num < 100) Then
            retVal = strTmp(num)
        End If

        Return retVal
    End Function
    ''' <summary>
    ''' 取首字母
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
#If False Then ' one copy is built: the one in 004_ESCal3/src
    Function ESF_pinyin(ParamArray args() As Object)
        If Not IsArray(args) Then Return ""
        Dim mny As String = CStr(args(0))
        FormulaFunctions.ClassifyLiteral(mny)

        Dim source As String = mny
        Dim maxlen As Integer = UBound(args)
        Dim takeLen As Integer
        If maxlen < 2 Then
            takeLen = 0
        Else
            Dim mny2 As String = CStr(args(1))
            FormulaFunctions.ClassifyLiteral(mny2)
            If Not IsNumeric(mny2) Then
                takeLen = 0
            Else
                takeLen = CInt(Int(mny2))
            End If
        End If

        If takeLen <= 0 Then
            takeLen = Len(source)
        End If
        If takeLen > Len(source) Then takeLen = Len(source)
        Dim curChar As String = ""
        Dim outP As String = ""
        Dim retV As String
        For j As Integer = 1 To takeLen
            Try
                curChar = Mid(source, j, 1)
                retV = ToPinYin(curChar)
                If retV = "" Then
                    Dim chChar As ChineseChar = New ChineseChar(CChar(curChar))
                    retV = chChar.Pinyins(0).ToString()
                    If Not String.IsNullOrEmpty(retV) Then
                        retV = retV.Substring(0, 1)
                    Else
                        retV = curChar
                    End If
                End If
            Catch e As Exception
                retV = curChar
            End Try
            outP = outP & retV
        Next
        Return outP
    End Function
#End If

    ''' <summary>
    ''' Compares p with each literal in turn. The first match decides the uppercase letter returned,
    ''' and no match returns "".
    ''' </summary>
    Private Shared Function ToPinYin(ByVal p As String) As String
        Dim str As String = ""
        If p = "" Then
            str = "H"
        ElseIf p = "" Then
            str = "Q"
        ElseIf p = "" Then
            str = "G"
        ElseIf p = "" Then
            str = "W"
        ElseIf p = "" Then
            str = "S"
        ElseIf p = "" Then
            str = "Q"
        ElseIf p = "" Then
            str = "Q"
        ElseIf p = "" Then
            str = "D"
        ElseIf p = "" Then
            str = "J"
        ElseIf p = "" Then
            str = "H"
        ElseIf p = "" Then
            str = "X"
        ElseIf p = "" Then
            str = "Q"
        ElseIf p = "" Then
            str = "C"
        ElseIf p = "" Then
            str = "Z"
        ElseIf p = "" Then
            str = "J"
        ElseIf p = "" Then
            str = "X"
        ElseIf p = "" Then
            str = "Q"
        ElseIf p = "" Then
            str = "X"
        ElseIf p = "" Then
            str = "Q"
        ElseIf p = "" Then
            str = "Z"
        ElseIf p = "" Then
            str = "P"
        ElseIf p = "" Then
            str = "W"
        ElseIf p = "" Then
            str = "Z"
        ElseIf p = "" Then
            str = "X"
        ElseIf p = "" Then
            str = "Q"
        ElseIf p = "" Then
            str = "S"
        ElseIf p = "" Then
            str = "N"
        ElseIf p = "" Then
            str = "N"
        ElseIf p = "" Then
            str = "Q"
        ElseIf p = "" Then
            str = "W"
        ElseIf p = "" Then
            str = "X"
        End If
        Return str
    End Function
    ''' <summary>
    ''' 字符 Base64 编码
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ESF_Base64(ParamArray args() As Object)
        ' The first argument passes through ClassifyLiteral, whose result is ignored. Null or
        ' empty text returns "". Otherwise the UTF-8 bytes are Base64-encoded, so "ab" becomes
        ' "YWI=".
        If Not IsArray(args) Then Return ""
        Dim s1 As String = CStr(args(0))
        FormulaFunctions.ClassifyLiteral(s1)
        If String.IsNullOrEmpty(s1) Then Return ""
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(s1))
    End Function


    ''' <summary>
    ''' 条件函数
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function IFS(ParamArray args() As Object)
        ' Reads the arguments as condition/value pairs starting at index 0. The loop stops at
        ' Length - 2, so an unpaired trailing argument is never tested as a condition. IFS(False,
        ' "a", "1", "b") returns "b", and no true condition returns "".
        If Not IsArray(args) Then Return ""
        Try

            Dim i As Integer
            For i = 0 To args.Length - 2 Step 2
                Dim cond = args(i)
                ' Accepted as true: the text true or "true" in any case, Boolean True, or "1". The
                ' text checks run first because of OrElse. A value that late binding cannot
                ' compare with True throws, and the catch then returns "" for the whole call.
                If LCase(cond) = """true""" OrElse LCase(cond) = "true" OrElse cond = True OrElse cond = "1" Then
                    Return args(i + 1)
                End If
            Next
            Return ""
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Normalizes a criterion of the form operator + operand. Doubled quotes collapse to one, the
    ''' operator is split off, and a bare word operand is wrapped in quotes so that it compares as
    ''' text. For example, &gt;abc becomes &gt;"abc" when calc.ReadToken(operand, 1, 0) returns the
    ''' whole operand.
    ''' </summary>
    Private Function FixString(ByVal p As String, ByVal calc As Calculator) As String
        Dim op As String = ""
        Dim operand As String = ""
        If InStr(p, Chr(34) & Chr(34)) > 0 Then
            p = Replace(p, Chr(34) & Chr(34), Chr(34))
        End If
        ' For inputs longer than two characters, a two-character operator is tried first and the
        ' code falls back to one character. Exactly two characters split as 1 + 1. Anything
        ' shorter leaves op and operand empty and returns p with only the quote collapsing
        ' applied.
        If Len(p) > 2 Then
            op = Left(p, 2)
            If (op = "") Or (op = "") Or (op = "") Then
                operand = Mid(p, 3)
            Else
                op = Left(p, 1)
                operand = Mid(p, 2)
            End If
        ElseIf Len(p) = 2 Then
            op = Left(p, 1)
            operand = Mid(p, 2)
        End If
        ' Numbers, the literal (null) and operands that already start with a quote are left as
        ' they are.
        If Not IsNumeric(operand) And Not operand = "(null)" Then
            If Left(operand, 1) <> Chr(34) Then
                If operand = calc.ReadToken(operand, 1, 0) Then
                    operand = Chr(34) & operand & Chr(34)
                    p = op & operand
                End If
            End If
        End If
        Return p
    End Function


    ''' <summary>
    ''' Counts completed whole years from dts to dte. DateDiff "yyyy" counts the calendar-year
    ''' boundaries crossed. Adding the Boolean turns True into -1, which drops one year when dte is
    ''' before the anniversary of dts in dte's year. A June start and a March end ten years later
    ''' give 10 - 1 = 9.
    ''' </summary>
    Private Function getYEARFRAC(ByVal dts As Date, ByVal dte As Date) As Integer
        Return DateDiff("yyyy", dts, dte) + (DateTime.Compare(dte, DateSerial(Year(dte), Month(dts), Day(dts))) < 0)
    End Function
    ''' <summary>
    ''' Same count, measured up to today's date.
    ''' </summary>
    Private Function getYEARFRAC(ByVal dts As Date) As Integer
        Dim dte As Date = Date.Today
        Return DateDiff("yyyy", dts, dte) + (DateTime.Compare(dte, DateSerial(Year(dte), Month(dts), Day(dts))) < 0)
    End Function
    ''' <summary>
    ''' 格式化数字
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function TEXT(ParamArray args() As Object)
        ' Needs at least two arguments: the value and the format, both passed through
        ' ClassifyLiteral. retVal carries the working value and is what the catch returns. A
        ' failed format therefore yields the value, possibly already rewritten as a date string.
        Dim retVal = Nothing
        Try
            Dim i As Integer
            Dim a As String
            Dim x As Object, fmt As String
            If Not IsArray(args) Then
                Return ""
            End If
            i = UBound(args)
            If i < 1 Then
                Return ""
            End If

            a = CStr(args(0))
            FormulaFunctions.ClassifyLiteral(a)
            retVal = a
            If i < 1 Then Return retVal

            fmt = CStr(args(1))
            FormulaFunctions.ClassifyLiteral(fmt)
            Dim fmtstr As String = fmt
            ' With no [dbnum2] tag, a format containing yy, m, d, h, s or aaaa in any case makes
            ' the value read as an OLE Automation serial number. The value is rewritten as
            ' "yyyy-MM-dd HH:mm:ss" so that the date branch below handles it. A non-numeric value
            ' makes CDbl throw, and the empty catch leaves the value unchanged.
            If Not Regex.IsMatch(fmt, "\[dbnum2\]", RegexOptions.IgnoreCase) Then
                If (Regex.IsMatch(fmt, "yy", RegexOptions.IgnoreCase) _
                         OrElse Regex.IsMatch(fmt, "m", RegexOptions.IgnoreCase) _
                             OrElse Regex.IsMatch(fmt, "d", RegexOptions.IgnoreCase) _
                                OrElse Regex.IsMatch(fmt, "h", RegexOptions.IgnoreCase) _
                        OrElse Regex.IsMatch(fmt, "s", RegexOptions.IgnoreCase) _
                    OrElse Regex.IsMatch(fmt, "aaaa", RegexOptions.IgnoreCase)) Then
                    Try
                        Dim dt As Date = Date.FromOADate(CDbl(retVal))
                        retVal = dt.ToString("yyyy-MM-dd HH:mm:ss")
                    Catch ex As Exception

                    End Try
                End If
            End If

            ' Numeric values with a [dbnum2] format go to FmtDbnum; other formats use VB Format.
            ' For example, 1.5 with "0.00" gives "1.50".
            If IsNumeric(retVal) Then
                If Regex.IsMatch(fmtstr, "\[dbnum2\]", RegexOptions.IgnoreCase) Then
                    x = FmtDbnum(CDbl(retVal), fmtstr)
                Else
                    x = Format(CDbl(retVal), fmtstr)
                End If
                Return x
            End If
            ' Maps spreadsheet-style date tokens to .NET ones: Y, D and S are lowercased, AAAA or
            ' aaaa becomes the weekday name dddd, and hh becomes the 24-hour HH.
            If IsDate(retVal) Then
                fmtstr = fmtstr.Replace("Y", "y")
                fmtstr = fmtstr.Replace("D", "d")
                fmtstr = fmtstr.Replace("S", "s")
                fmtstr = fmtstr.Replace("AAAA", "dddd")
                fmtstr = fmtstr.Replace("aaaa", "dddd")
                fmtstr = fmtstr.Replace("hh", "HH")
                ' m can mean month or minute, so the format is split at colons. A colon segment of
                ' at most two characters that contains m is read as minutes and lowercased; a
                ' longer one is a date part and its m become M. "yyyy-mm-dd HH:mm:ss" splits into
                ' "yyyy-mm-dd HH", "mm" and "ss", and is rebuilt as "yyyy-MM-dd HH:mm:ss".
                Dim a2() As String = fmtstr.Split(":"c)
                For i = 0 To a2.Length - 1
                    If a2(i).Contains("m") OrElse a2(i).Contains("M") Then
                        If a2(i).Length <= 2 Then
                            a2(i) = a2(i).Replace("M", "m")
                        Else
                            a2(i) = a2(i).Replace("m", "M")
                        End If
                    End If
                Next
                ' Each segment is rejoined with a leading ":", and Substring(1) then removes the
                ' first colon.
                fmtstr = ""
                For i = 0 To a2.Length - 1
                    fmtstr = fmtstr & ":" & a2(i)
                Next

                fmtstr = fmtstr.Substring(1)
                x = Format(CDate(retVal), fmtstr)
                Return x
            Else
                ' Values that are neither numbers nor dates are passed to Format unchanged.
                x = Format(retVal, fmtstr)
                Return x
            End If
        Catch e As Exception
            Return retVal
        End Try
    End Function
    ''' <summary>
    ''' 查找字符出现的位置
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
#If False Then ' one copy is built: the one in 004_ESCal3/src
    Function SEARCH(ParamArray args() As Object)
        Return ""
    End Function
#End If
    ''' <summary>
    ''' 是否引用错误·
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ISERROR(ParamArray args() As Object)
        ' True when args is Nothing, or when the first argument's text exactly equals one of the
        ' seven error literals. List.Contains compares case-sensitively, so "#n/a" gives False.
        If args Is Nothing Then Return True
        Dim param As String = CStr(args(0))
        Dim errList As New List(Of String)(New String() {"#N/A", "#VALUE!", "#REF!", "#DIV/0!", "#NUM!", "#NAME?", "#NULL!"})
        If errList.Contains(param) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' 是否为其他类型正确值
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ISERR(ParamArray args() As Object)
        ' Only "#VALUE!" counts, compared by late binding, so "#N/A" and the other error literals
        ' give False.
        If args Is Nothing Then Return True
        Dim param = args(0)
        If param = "#VALUE!" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' 是否为真
    ''' </summary>
    ''' <param name="val"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetBoolVal(ByVal val) As Boolean
        ' Booleans pass through and Nothing is False. Numbers, including numeric text such as " 0
        ' ", are tested against zero. TRUE and FALSE in any case map directly, "0" and "" are
        ' False, and any other text such as "abc" is True. A failure during conversion gives
        ' False.
        If TypeOf val Is Boolean Then Return val
        If val Is Nothing Then Return False

        Try
            ' IsNumeric accepts numeric strings, and val <> 0 then compares by late binding as a
            ' number, so "2" gives True.
            If IsNumeric(val) Then Return (val <> 0)
            If Not TypeOf val Is String Then val = val.ToString()
            If UCase(val) = "FALSE" Then
                val = False
            ElseIf UCase(val) = "TRUE" Then
                val = True
            Else
                If val = "0" Then
                    val = False
                ElseIf val = "" Then
                    val = False
                Else
                    val = True
                End If
            End If
            Return CBool(val)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' 截断指定位数
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Trunc(ParamArray args() As Object)
        Try
            Dim i As Integer
            Dim num, postion

            If Not IsArray(args) Then Return ""
            ' At least two arguments are required; fewer return "".
            i = UBound(args)
            If i < 1 Then
                Return ""
            End If

            num = args(0)
            ' The first argument must convert through FormulaFunctions.TryConvertToNumber,
            ' otherwise the function returns "".
            If Not FormulaFunctions.TryConvertToNumber(num) Then Return ""

            num = CDbl(num)
            ' Fix truncates toward zero, so -2.7 gives -2.
            Dim num1 = Fix(num)

            ' With exactly two arguments the result is Fix(num); args(1) is read as the position
            ' only when there are three or more.
            If i = 1 Then Return num1

            postion = args(1)
            If Not IsNumeric(postion) Then
                ' A non-numeric position continues only when ClassifyLiteral returns 1; otherwise
                ' the integer part is returned.
                If FormulaFunctions.ClassifyLiteral(postion) <> 1 Then
                    Return num1
                End If
            End If
            postion = CInt(postion)
            If postion = 0 Then Return num1
            ' The sign is kept apart and the work is done on the magnitude, so both directions
            ' truncate toward zero; the sign is restored in the return.
            Dim cell2 = CInt(FormulaFunctions.Sign(num))
            num = Math.Abs(num)
            If postion < 0 Then
                ' A negative position zeroes integer digits. With -2, 1234.5 becomes 1234 - (1234
                ' Mod 100) = 1200, and -1234.5 becomes -1200.
                num = Int(CDec(num))
                num = num - (num Mod (10 ^ (-1 * postion)))
            Else
                ' A positive position cuts the text after the decimal point. 3.14159 with position
                ' 2 gives i2 = 1, five decimals, and Substring(0, 4) = "3.14". Fewer decimals than
                ' the position leave the number unchanged. So does a culture-aware CStr result
                ' with no "." in it, such as "1E-05" or one that uses a comma separator.
                Dim s As String = CStr(num)
                Dim i2 As Integer = s.IndexOf(".")
                If i2 >= 0 Then
                    Dim len2 As Integer = s.Length - (i2 + 1)
                    If len2 <= postion Then
                    Else
                        s = s.Substring(0, i2 + 1 + postion)
                        num = CDbl(s)
                    End If
                End If
            End If

            Return cell2 * num
        Catch e As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 指定范围随机整数
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
#If False Then ' one copy is built: the one in 004_ESCal3/src
    Function RANDBETWEEN(ParamArray args() As Object) As Integer
        Try
            Dim min As Integer, max As Integer
            min = CInt(args(0))
            max = CInt(args(1))
            Return Int((max - min + 1) * RAND()) + min
        Catch e As Exception
            Return 0
        End Try
    End Function
#End If
    ''' <summary>
    ''' 返回一个数字在数字列表中的排位
    '''  Rank    序数
    '''  Order   排序方式
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
#If False Then ' one copy is built: the one in 004_ESCal3/src
    Function RANK(ParamArray args() As Object)
        Dim ascending As Boolean = False
        Dim hasOrder As Boolean = False
        Try
            If args(args.Length - 1) Is Nothing Then
                ReDim Preserve args(args.Length - 2)
            End If
            If args.Length < 2 Then Return ""
            If IsNumeric(args(args.Length - 1)) AndAlso (args(args.Length - 1) = 0 OrElse args(args.Length - 1) = 1) Then
                hasOrder = True
                ascending = (args(args.Length - 1) = 1)
            ElseIf args(args.Length - 1) IsNot Nothing Then
                If args(args.Length - 1).ToString() = "TRUE" OrElse args(args.Length - 1).ToString() = "FALSE" Then
                    hasOrder = True
                    ascending = (args(args.Length - 1).ToString() = "TRUE")
                End If
            End If
            Dim rValue As Double = CDbl(args(0))
            Dim dblist As New List(Of Double)
            For i As Integer = 1 To args.Length - IIf(hasOrder, 2, 1)
                If IsNumeric(args(i)) Then
                    dblist.Add(CDbl(args(i)))
                End If
            Next
            dblist.Sort()
            If Not ascending Then
                dblist.Reverse()
            End If
            If dblist.Contains(rValue) Then
                Return dblist.IndexOf(rValue) + 1
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End If
    ''' <summary>
    ''' 货币数字格式转换
    ''' </summary>
    ''' <param name="mny">double 值</param>
    ''' <param name="fmt">格式字符串，[dbnum2] 时返回中文大写</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function FmtDbnum(ByVal mny As Double, ByVal fmt As String)
        ' Works in two modes. When fmt is exactly "[dbnum2]" in any case, the integer part is read
        ' with place units and each fraction digit is appended as its own numeral. Any other fmt
        ' is applied with Format after the tag is removed, and then every ASCII digit is replaced
        ' by its numeral.
        Dim ch As String() = New String(10) {}
        ch(0) = "零"
        ch(1) = "壹"
        ch(2) = "贰"
        ch(3) = "叁"
        ch(4) = "肆"
        ch(5) = "伍"
        ch(6) = "陆"
        ch(7) = "柒"
        ch(8) = "捌"
        ch(9) = "玖"
        ' unit(0) is empty here, unlike ESF_mnyToCap, so no 元 is written and 10 reads as 壹拾.
        Dim unit As String() = New String(12) {}
        unit(0) = ""
        unit(1) = "拾"
        unit(2) = "佰"
        unit(3) = "仟"
        unit(4) = "万"
        unit(5) = "拾"
        unit(6) = "佰"
        unit(7) = "仟"
        unit(8) = "亿"
        unit(9) = "拾"
        unit(10) = "佰"
        unit(11) = "仟"
        unit(12) = "万"

        Dim StrNum As String = ""

        Try
            If fmt.ToLower() = "[dbnum2]" Then
                ' Zero returns the single numeral 零.
                If mny = 0 Then
                    Return ch(0)
                End If
                Dim isNeg As Boolean = mny < 0
                mny = Math.Abs(mny)
                Dim dummy As Double = Int(mny)
                ' The fraction digits come from the text of mny starting at the separator, so they
                ' are copied as written rather than rounded; 12.5 gives ".5".
                Dim strd As String = mny.ToString()
                If strd.IndexOf(".") > -1 Then
                    strd = strd.Substring(strd.IndexOf("."))
                Else
                    strd = ""
                End If
                Dim numI As String = Nothing
                ' Uses the same two-pass algorithm as ESF_mnyToCap. For 10, place 1 writes 壹拾 and
                ' the zero at place 0 appends the empty unit(0), leaving 壹拾. An integer part of 0
                ' becomes 零.
                If dummy <> 0 Then
                    numI = CStr(dummy)
                    Dim nlen As Integer = Len(numI)
                    If nlen > 13 Then Return ""

                    Dim dumpStr As String(,) = New String(3, 20) {}
                    Dim cs As String = Nothing
                    Dim index As Integer = -1
                    For i As Integer = nlen - 1 To 0 Step -1
                        cs = numI.Substring(i, 1)
                        If cs <> "" Then
                            index += 1
                            ' 数值
                            dumpStr(0, index) = cs
                            ' 修正
                            dumpStr(1, index) = ch(CInt(cs))
                            ' 修正
                            dumpStr(2, index) = unit(index)
                        End If
                    Next

                    Dim cycleTimes As Integer = index
                    numI = ""
                    Dim token As Boolean = False
                    index = -1
                    For i As Integer = cycleTimes To 0 Step -1
                        Dim v As Integer = CInt(dumpStr(0, i))
                        If v = 0 Then
                            token = True
                            If Not ((index = 0) Or (index = 4) Or (index = 8)) Then
                                If (i = 0) Or (i = 4) Or (i = 8) Then
                                    numI = numI & unit(i)
                                    index = i
                                End If
                            End If
                        Else
                            If token Then
                                numI &= ch(0) & dumpStr(1, i) & dumpStr(2, i)
                                token = False
                            Else
                                numI &= dumpStr(1, i) & dumpStr(2, i)
                            End If
                            index = i
                        End If
                    Next
                    If token And (index <> 0) Then numI &= unit(0)
                Else
                    numI = ch(0)
                End If
                If isNeg Then
                    numI = "" & numI
                End If
                If strd = "" Then
                    Return numI
                End If
                Dim s As Char
                ' The separator character is handled on its own branch. Each digit indexes ch
                ' through a late-bound string-to-integer conversion.
                For Each s In strd.ToCharArray()
                    StrNum = CStr(s)
                    If StrNum = "." Then
                        numI = numI & ""
                    Else
                        numI = numI & ch(StrNum)
                    End If
                Next
                Return numI
            Else
                ' In the other mode, "[DBNum2]0.00" with 3.5: Format gives "3.50", and the digit
                ' replacement gives "叁.伍零".
                fmt = Regex.Replace(fmt, "\[dbnum2\]", "", RegexOptions.IgnoreCase)
                fmt = Format(mny, fmt)

                For i As Integer = 0 To 9
                    fmt = fmt.Replace(i.ToString(), ch(i))
                Next
                Return fmt
            End If
        Catch e As Exception
            ' Any exception in either mode yields "".
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' 替换字符串中的子字符串
    ''' 代替字符串中的指定旧文本
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SUBSTITUTE(ParamArray args() As Object)
        Dim txt As String = ""
        Try
            txt = CStr(args(0))
            Dim old_text As String = CStr(args(1))
            Dim new_text As String = CStr(args(2))
            Dim instance_num As Integer = 0
            Dim pos As Integer
            ' The optional fourth argument picks which occurrence to replace. A missing or Nothing
            ' value leaves 0, which means replace every occurrence.
            If args.Length > 3 AndAlso Not args(3) Is Nothing Then
                instance_num = CInt(args(3))
            End If
            ' Empty old text returns the input unchanged.
            If String.IsNullOrEmpty(old_text) Then Return txt
            If instance_num = 0 Then Return txt.Replace(old_text, new_text)
            ' Walks the occurrences left to right without overlap. pos starts at 0 and jumps past
            ' each match that is not the target. ("a-b-c", "-", "+", 2) finds matches at 1 and 3
            ' and returns "a-b+c". Too few occurrences, or a negative instance_num, return the
            ' text unchanged.
            For i As Integer = 1 To instance_num
                pos = txt.IndexOf(old_text, pos)
                If pos < 0 Then
                    Return txt
                End If
                If (i = instance_num) Then
                    Return txt.Substring(0, pos) & new_text & txt.Substring(pos + old_text.Length)
                Else
                    pos = pos + old_text.Length
                End If
            Next
            Return txt
        Catch e As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Dollar 小数位转换函数
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DOLLAR(ParamArray args() As Object)
        Try
            Dim decimals As Integer = 2
            Dim strDecimals As String = "#,##0"
            Dim d As Double
            d = CDbl(args(0))
            If args.Length > 1 AndAlso Not args(1) Is Nothing Then
                decimals = CInt(args(1))
            End If
            ' Positive decimals use Math.Round, which rounds midpoints to even by default. The
            ' pattern becomes "#,##0." followed by that many zeros, so 2 gives "#,##0.00".
            If decimals > 0 Then
                d = Math.Round(d, decimals)
            Else
                ' For decimals of 0 or below, t = 10^(1 - decimals). Rounding d / t to one decimal
                ' rounds d to a multiple of 10^(-decimals). 0 gives t = 10, i.e. whole numbers. -1
                ' gives t = 100, so 1234.5 → 12.345 → 12.3 → 1230, shown as "¥1,230".
                Dim t As Long = CLng(10 ^ Math.Abs(decimals - 1))
                d = Math.Round(d / t, 1) * t
            End If
            If decimals > 0 Then
                strDecimals = strDecimals & "." & "".PadRight(decimals, "0"c)
            End If
            ' Prefixes ¥ to the grouped number; any exception above falls through to return "".
            Return "¥" & Format(d, strDecimals)
        Catch
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' 将文本组合起来，各文本之间有指定的分隔符
    ''' TEXTJOIN ( delimiter, ignore_empty, text1, [text2], ... )
    ''' 参数：
    ''' Delimiter     必需。    要用作分隔符的字符串。
    ''' Ignore_empty    必需。    如果此参数设置为 TRUE，则空文本将被忽略。
    ''' Text     必需。    要合并的文本。
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function TEXTJOIN(ParamArray args() As Object)
        ' args(0) is the delimiter and args(1) goes through CBool, which throws for non-Boolean
        ' text and so returns "". The texts joined run from index 2 through the next-to-last
        ' argument.
        Try
            Dim delimiter As String = CStr(args(0))
            Dim ignore_empty As Boolean = CBool(args(1))
            Dim txt = ""
            For i As Integer = 2 To args.Length - 2
                If ignore_empty AndAlso String.IsNullOrEmpty(CStr(args(i))) Then
                    Continue For
                Else
                    ' The delimiter is added before every kept item except the one at index 2.
                    If i <> 2 Then txt = txt & delimiter
                    txt = txt & args(i)
                End If
            Next
            Return txt
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' LENB
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function LENB(ParamArray args() As Object)
        ' Counts characters with a code above 255 as two and all others as one, so "a中" gives 3. A
        ' failure returns "".
        Dim leng As Integer = 0
        Try
            Dim param As String = CStr(args(0))
            For i As Integer = 0 To param.Length - 1
                leng = leng + IIf(Convert.ToInt32(param(i)) > 255, 2, 1)
            Next
            Return leng
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' LEFT1
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function LEFT1(ParamArray args() As Object)
        ' The count defaults to 1 and Math.Min clamps it to the text length. A negative count
        ' makes Substring throw, which returns "".
        Dim n As Integer = 1
        Try
            Dim str = CStr(args(0))
            If args.Length > 1 AndAlso Not args(1) Is Nothing Then
                n = CInt(args(1))
            End If
            Return str.Substring(0, Math.Min(str.Length, n))
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' 返回满足给定条件(象素)的若干行或列单元格的平均值
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AVERAGEIF(ParamArray args() As Object)
        ' Averages the numeric values whose paired criteria cell matches a single criterion, using
        ' either exact text equality or an expression that Calculator evaluates.
        Dim count As Integer
        Dim i As Integer
        Dim operators As String = ""
        Dim operand As String = ""

        Dim avg As Double
        Dim upper As Integer
        ' A new Calculator is made for each call; it reads tokens and evaluates the comparison
        ' expressions.
        Dim c = New Calculator
        Try
            If Not IsArray(args) Then Return 0
            upper = UBound(args)
            ' The argument count must be even and at least four, i.e. UBound odd and at least 3;
            ' other counts return 0.
            If upper < 3 Then
                Return 0
            End If
            If upper Mod 2 <> 1 Then Return 0

            avg = 0
            ' With len1 = upper \ 2, args(0..len1-1) are the criteria cells and args(len1) is the
            ' criterion. args(len1+1..2*len1) are the values, paired with the cells by offset.
            ' With six arguments: cells at 0 and 1, criterion at 2, values at 3 and 4.
            Dim len1 As Integer = upper \ 2
            Dim val1 = CStr(args(len1))
            Dim isn As Boolean = False

            ' A criterion with no >, < or = uses equality mode. A leading = is stripped and also
            ' selects equality, so "=5" is compared as "5".
            If Not (InStr(val1, ">") > 0 Or InStr(val1, "<") > 0 Or InStr(val1, "=") > 0) Then
                isn = True
            ElseIf Left(val1, 1) = "=" Then
                val1 = Mid(val1, 2)
                isn = True
            End If

            ' Otherwise the criterion gets the same normalization as FixString: quotes collapse,
            ' the operator splits off and a bare word operand is quoted. Here the null check is
            ' against the quoted form of (null).
            If Not isn Then
                If InStr(val1, Chr(34) & Chr(34)) > 0 Then
                    val1 = Replace(val1, Chr(34) & Chr(34), Chr(34))
                End If
                If Len(val1) > 2 Then
                    operators = Left(val1, 2)
                    If operators = "" Or operators = "" Or operators = "" Then
                        operand = Mid(val1, 3)
                    Else
                        operators = Left(val1, 1)
                        operand = Mid(val1, 2)
                    End If
                ElseIf Len(val1) = 2 Then
                    operators = Left(val1, 1)
                    operand = Mid(val1, 2)
                End If
                If Not IsNumeric(operand) And Not operand = Chr(34) & "(null)" & Chr(34) Then
                    If Not Left(operand, 1) = Chr(34) Then
                        ' i has not yet been assigned by the loop, so ReadToken receives 0.
                        If operand = c.ReadToken(operand, 1, i) Then
                            operand = Chr(34) & operand & Chr(34)
                            val1 = operators & operand
                        End If
                    End If
                End If
            End If

            For i = 0 To len1 - 1
                Dim criteria As String = ""
                Dim values As String = CStr(0)
                criteria = CStr(args(i))
                values = CStr(args(len1 + i + 1))
                Try
                    ' Values whose text is TRUE or FALSE never count, even when the criterion
                    ' matches.
                    If Not IsNumeric(values) Then
                        If Trim(UCase(values)) = "TRUE" OrElse Trim(UCase(values)) = "FALSE" Then Continue For
                    End If

                    If isn Then
                        ' Equality mode compares the cell text with the criterion exactly and
                        ' case-sensitively. Only a value that is numeric, or that passes
                        ' ClassifyLiteral = 1 and is then numeric, is added.
                        If criteria <> val1 Then Continue For
                        If Not IsNumeric(values) Then
                            If FormulaFunctions.ClassifyLiteral(values) <> 1 Then Continue For
                        End If
                        If IsNumeric(values) Then
                            avg = avg + CDbl(values)
                            count = count + 1
                        End If
                        Continue For
                    Else
                        ' Comparison mode quotes non-numeric, non-empty cells so the expression
                        ' compares text, as in "apple">"b". Numbers and empty cells go in as they
                        ' are. A cell 5 with criterion ">3" builds "5>3" for Calculate, and only a
                        ' result whose text is TRUE in any case counts.
                        If Not IsNumeric(criteria) And Not criteria = "" Then
                            criteria = Chr(34) & criteria & Chr(34)
                        End If
                        Dim result As String = CStr(c.Calculate(criteria & val1, 4, False))
                        If UCase(result) = "TRUE" Then
                            If Not IsNumeric(values) Then
                                If FormulaFunctions.ClassifyLiteral(values) <> 1 Then Continue For
                            End If
                            If IsNumeric(values) Then
                                avg = avg + CDbl(values)
                                count = count + 1
                            End If
                        End If
                    End If
                Catch
                End Try
            Next
            If Not IsNumeric(avg) Then avg = 0
            ' With no matching values the result is 0 rather than a division by zero; an outer
            ' failure returns Nothing.
            If count > 0 Then
                Return avg / count
            Else
                Return 0
            End If
        Catch e As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' 错误处理函数 refname IFERROR(args(0),args(1))-判断args(0)执行结果是否错误,错误则执行args(1)
    '''  IFERROR(TRUE,1/0) =>  TRUE
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function IFERROR(ParamArray args() As Object)
        ' The fallback is taken only when the first argument's text is one of the error literals
        ' ISERROR lists; ("#DIV/0!", 0) gives 0. Any other first value is returned as is.
        If Not IsArray(args) Then Return 0
        If ISERROR(args(0)) Then
            Return args(1)
        Else
            Return args(0)
        End If
    End Function
    ''' <summary>
    ''' 返回圆周率 俗称派
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function PI(ParamArray args() As Object) As Double
        ' The arguments are ignored.
        Return Math.PI
    End Function
    ''' <summary>
    ''' LEFTB
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function LEFTB(ParamArray args() As Object) As String
        ' Accumulates byte widths and stops before the first character that would exceed the
        ' budget. ("ab中c", 3): a makes 1, b makes 2, 中 makes 4, so the result is "ab". Text that
        ' fits is returned whole.
        Try
            Dim txt As String = CStr(args(0))
            Dim num_chars As Integer = CInt(args(1))
            Dim numBytes As Integer = 0
            Dim i As Integer = 0
            For i = 0 To txt.Length - 1
                If AscW(txt(i)) > 255 OrElse AscW(txt(i)) < 0 Then
                    numBytes += 2
                Else
                    numBytes += 1
                End If
                If numBytes > num_chars Then
                    Return txt.Substring(0, i)
                End If
            Next
            Return txt
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' RIGHTB
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function RIGHTB(ParamArray args() As Object) As String
        ' Counts from the end and keeps what follows the first character that breaks the budget.
        ' ("ab中c", 3): c makes 1, 中 makes 3, b makes 4, so Substring(2) gives "中c".
        Try
            Dim txt As String = CStr(args(0))
            Dim num_chars As Integer = CInt(args(1))
            Dim numBytes As Integer = 0
            Dim i As Integer = 0
            For i = txt.Length - 1 To 0 Step -1
                If AscW(txt(i)) > 255 OrElse AscW(txt(i)) < 0 Then
                    numBytes += 2
                Else
                    numBytes += 1
                End If

                If numBytes > num_chars Then
                    Return txt.Substring(i + 1)
                End If
            Next
            Return txt
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' 根据array的索引值从列表中选择一个值
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CHOOSE(ParamArray args() As Object)
        ' The index comes from args(0) through Double.TryParse and is converted to Integer with
        ' rounding to even, so 2.5 gives 2. Text that doesn't parse leaves 0.
        Try
            Dim index As Integer = 0
            Dim dbvalue As Double
            If Double.TryParse(CStr(args(0)), dbvalue) Then index = CType(dbvalue, Integer)

            ' Valid indexes run from 1 to Length - 2, so the last argument can never be chosen;
            ' anything outside that range returns "#VALUE!".
            If index < 1 OrElse index > args.Length - 2 Then Return "#VALUE!"

            Return args(index)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' MID
    ''' </summary>
    ''' <param name="args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function MID1(ParamArray args() As Object)
        ' start_num is 1-based. Below 1 it returns "#VALUE!", and past the end it returns "". A
        ' count that is negative or runs past the end makes Substring throw, which returns
        ' String.Empty. An unparsable count leaves 0 and gives "".
        Try
            If args.Length < 3 Then Return ""
            Dim txt As String = CStr(args(0))
            Dim start_num As Integer = 0
            Dim dbvalue As Double
            If Double.TryParse(CStr(args(1)), dbvalue) Then start_num = CType(dbvalue, Integer)
            Dim num_chars As Integer = 0
            Dim dbvalue2 As Double
            If Double.TryParse(CStr(args(2)), dbvalue2) Then num_chars = CType(dbvalue2, Integer)

            If start_num < 1 Then Return "#VALUE!"
            If start_num > txt.Length Then Return ""

            Return txt.Substring(start_num - 1, num_chars)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Function ABS(ParamArray args() As Object)
        Try
            ' No arguments or a non-numeric first argument gives 0.
            If args.Length = 0 Then Return 0
            Dim num1 As Double
            Dim num As Object = args(0)
            If Not IsNumeric(num) Then Return 0
            num1 = CDbl(num)
            Return Math.Abs(num1)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Function QUOTIENT(ParamArray args() As Object)
        Try
            ' Returns "" unless at least three arguments are given, though only the first two are
            ' read. Unparsable operands also give "", and a zero divisor gives "#VALUE!".
            If args.Length < 3 Then Return ""

            Dim dividend As Double
            Dim divisor As Double
            If Not Double.TryParse(CStr(args(0)), dividend) Then Return ""
            If Not Double.TryParse(CStr(args(1)), divisor) Then Return ""
            If divisor = 0 Then Return "#VALUE!"
            Dim result As Double = dividend / divisor
            ' Truncates toward zero: -7 / 2 = -3.5 goes to Ceiling and gives -3, while 7 / 2 goes
            ' to Floor and gives 3.
            Return IIf(result < 0, Math.Ceiling(result), Math.Floor(result))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Two numeric strings compare as Decimal, so "10" sorts after "9". Any other pair uses
    ''' culture-sensitive String.Compare, where "10" sorts before "9".
    ''' </summary>
    Private Function Compare(ByVal str1 As String, ByVal str2 As String) As Integer
        If IsNumeric(str1) AndAlso IsNumeric(str2) Then
            Return Decimal.Compare(Decimal.Parse(str1), Decimal.Parse(str2))
        Else
            Return String.Compare(str1, str2)
        End If
    End Function

    Function VLOOKUP(ParamArray args() As Object)
        Try
            Dim result = ""
            Dim vquery = ""
            Dim col_index_num = 1
            Dim range_lookup As Boolean = True

            vquery = CStr(args(0))
            ' The table is the first argument after the query whose text starts with "{". The next
            ' argument is the column number, parsed by Integer.Parse; a failure reaches the catch
            ' and returns "". The one after that, when present, is range_lookup read through
            ' GetBoolVal, with a default of True.
            For i As Integer = 1 To args.Length - 1
                If args(i) <> Nothing AndAlso args(i).ToString().StartsWith("{") Then
                    result = CStr(args(i))
                    col_index_num = Integer.Parse(CStr(args(i + 1)))
                    If (args.Length > i + 2) AndAlso (Not args(i + 2) Is Nothing) Then
                        range_lookup = GetBoolVal(args(i + 2))
                    End If

                    Exit For
                End If
            Next

            If vquery = "" Then Return "#N/A"
            If String.IsNullOrEmpty(result) Then Return ""

            Dim rows As Integer = 1

            Dim list As New Dictionary(Of String, String())()


            ' Outer braces are trimmed, rows are split on "},{" and cells on commas, so
            ' "{a,1},{c,3}" gives rows "a,1" and "c,3". There is no quoting, so a comma inside a
            ' cell splits it.
            Dim arr() As String = result.Trim("{"c, "}"c).Split(New String() {"},{"}, System.StringSplitOptions.RemoveEmptyEntries)
            For Each line As String In arr
                Dim items As String() = line.Split(New [Char]() {","c})
                ' Keys are lowercased here and the query is lowercased later, so matching ignores
                ' case. Rows whose first cell is empty are skipped.
                items(0) = items(0).ToLower()

                If String.IsNullOrEmpty(items(0)) Then
                    Continue For
                End If
                ' For duplicate keys, exact mode keeps the first row and approximate mode keeps
                ' the last.
                If Not list.ContainsKey(items(0)) Then
                    list.Add(items(0), items)
                Else
                    If range_lookup Then
                        list(items(0)) = items
                    End If
                End If

                ' rows ends up as the cell count of the widest row, which bounds col_index_num. A
                ' shorter row picked with a large column throws, and the catch returns "".
                rows = Math.Max(rows, items.Length)
            Next

            If col_index_num < 1 Then
                Return "#VALUE!"
            Else
                If col_index_num > rows Then
                    Return "#REF!"
                End If
            End If

            vquery = vquery.ToLower()
            ' Exact mode is a dictionary lookup on the lowercased query.
            If Not range_lookup Then
                If list.ContainsKey(vquery) Then
                    Return list(vquery)(col_index_num - 1)
                Else
                    Return "#N/A"
                End If
            End If

            ' Approximate mode walks the keys backward in the dictionary's enumeration order, and
            ' the first key that Compare finds not greater than the query wins. Query "b" over
            ' {a,1},{c,3}: c is greater, a is not, so the result is "1". A query below every key
            ' gives "#N/A".
            For Each key1 As String In list.Keys.Reverse()
                Dim num As Integer = Compare(vquery, key1)
                If num >= 0 Then
                    Return list(key1)(col_index_num - 1)
                End If
            Next
            Return "#N/A"
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Function ISNUMBER(ParamArray args() As Object)
        Try
            ' Numeric text such as "12" counts as a number. With no arguments the function returns
            ' 0, not False.
            If args.Length = 0 Then Return 0
            Dim num1 As Object = args(0)
            If Not IsNumeric(num1) Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works in radians. Math.Acos returns NaN outside -1..1, and non-numeric input gives 0.
    ''' </summary>
    Function ACOS(ParamArray args() As Object)
        Try
            If args.Length = 0 Then Return 0
            Dim num1 As Object = args(0)
            If Not IsNumeric(num1) Then Return 0
            Return Math.Acos(CDbl(num1))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Function POWER(ParamArray args() As Object)
        Try
            ' A single argument makes args(1) throw, and the catch returns 0.
            If args.Length = 0 Then Return 0
            Dim num1 As Object = args(0)
            Dim num2 As Object = args(1)
            If Not IsNumeric(num1) OrElse Not IsNumeric(num2) Then Return 0
            Return CDbl(num1) ^ CDbl(num2)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The brackets let the function use the name SIN; the angle is in radians, and non-numeric
    ''' input gives 0.
    ''' </summary>
    Function [SIN](ParamArray args() As Object)
        Try
            If args.Length = 0 Then Return 0
            Dim num1 As Object = args(0)
            If Not IsNumeric(num1) Then Return 0
            Return Math.Sin(CDbl(num1))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The angle is in radians, and non-numeric input gives 0.
    ''' </summary>
    Function COS(ParamArray args() As Object)
        Try
            If args.Length = 0 Then Return 0
            Dim num1 As Object = args(0)
            If Not IsNumeric(num1) Then Return 0
            Return Math.Cos(CDbl(num1))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Each character is encoded on its own with HttpUtility.UrlEncode, which uses UTF-8.
    ''' Multi-character escapes are uppercased, so 中 gives "%E4%B8%AD" and a literal + gives "%2B".
    ''' </summary>
    Function ENCODEURL(ParamArray args() As Object) As String
        Try
            Dim input As String = CStr(args(0))
            Dim sb As New System.Text.StringBuilder()
            Dim c As Char
            For i As Integer = 0 To input.Length - 1
                c = input(i)
                Dim s As String = System.Web.HttpUtility.UrlEncode(CStr(c))
                If s.Length > 1 Then s = s.ToUpper()
                ' UrlEncode turns a space into "+" and leaves ( ) ! * unescaped, so these lines
                ' convert them to percent escapes. A literal + already arrives as %2B, so only a
                ' space maps to %20.
                If s = "+" Then s = "%20"
                If s = "(" Then s = "%28"
                If s = ")" Then s = "%29"
                If s = "!" Then s = "%21"
                If s = "*" Then s = "%2A"
                sb.Append(s)
            Next
            Return sb.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
