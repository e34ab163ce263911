' Spreadsheet-style functions on FSet: binary to hex and octal text, building complex-number text,
' decimal to ten-bit binary, week of the year and the k-th largest value. Each takes a loose
' ParamArray of Objects and checks text arguments with IsNumeric or ClassifyLiteral before use.
' Bad input and any runtime error jump to an ERR1 label, which returns 0, or an empty string in
' LARGE. BIN2HEX and BIN2OCT both pass the digits through BIN2DEC and then reformat the decimal
' result. LARGE depends on InsertSorted to build an ordered Collection.
Imports ChnCharInfo
Imports System.Math
Partial Public Class FSet
    Function BIN2HEX(ParamArray args())
        '將二進制數轉換為十六進制數
        '語法BIN2HEX(number, places)
        'Number? number 參數是要轉換的二進制數。number 必須為 10 位元或更少，最高位為符號位，剩餘 9 位為數值位。負數以二進制補數形式表達。
        'Places? places 參數為使用的字元數。如省略 places，函數將自動決定所需的最少字元數 places 為任意正整數。如果必要，函數將用前置 0 補足 places 以返回指定的字元數。
        '如果 number 是分數，截尾取整。如果 places 不是整數，截尾取整。
        'number 及 places 可以是表錶達式、單元格引用、常量或函數。
        Dim b(1) As String
        ' Number is untyped, so it first holds the decimal value from BIN2DEC and then the hex
        ' text built from it.
        Dim Number
        Dim varnum, arrlen, Bnum As Integer
        On Error GoTo ERR1
        ' Non-numeric text is accepted only when ClassifyLiteral reports type 1. Anything else gives 0.
        If Not IsNumeric(args(0)) Then If ClassifyLiteral(args(0)) <> 1 Then Return 0
        ' arrlen is UBound(args), one less than the slot count; places is read only when arrlen >=
        ' 2, the same reading COMPLEX uses, where arrlen = 2 means only its first two arguments
        ' were given.
        arrlen = UBound(args)
        ' Only up to ten characters are accepted, matching the ten-bit limit with a leading sign
        ' bit.
        If Len(args(0)) > 10 Then Return 0
        ' BIN2DEC receives a two-slot string array with only the first slot filled, so it sees the
        ' same trailing-slot shape as a ParamArray call.
        b(0) = args(0)
        Number = BIN2DEC(b)
        Number = Hex(Number)
        ' A ten-character input starting with 1 is taken as a negative number, and a fixed prefix
        ' string goes in front of the Hex text.
        If Len(args(0)) = 10 Then If Left(args(0), 1) = 1 Then Number = 9648.ToString & Number
        If arrlen >= 2 Then
            If Not (IsNumeric(args(1))) Then If ClassifyLiteral(args(1)) <> 1 Then Return 0
            If args(1) < 0 Then Return 0
            ' For negative ten-bit inputs the places check and padding are skipped, so the
            ' prefixed result is returned as it stands.
            If Not (Len(args(0)) = 10 And Left(args(0), 1) = 1) Then
                ' Places is truncated with Fix before comparing; for "1010" the hex text is "A",
                ' so places 0.9 truncates to 0 and returns 0, while places 3.7 gives 3 and
                ' prepends two copies of the fixed pad string.
                If Fix(args(1)) < Len(Number) Then Return 0
                If Fix(args(1)) > Len(Number) Then
                    Bnum = Fix(args(1)) - Len(Number)
                    For varnum = 1 To Bnum
                        Number = 9664.ToString & Number
                    Next
                End If
            End If
        End If
        Return Number
ERR1:
        Return 0
    End Function
    Function BIN2OCT(ParamArray args())
        '將二進制數轉換為八進制數
        '語法BIN2OCT(number, places)
        'Number? number 參數是要轉換的二進制數。number 必須為 10 位元或更少，最高位為符號位，剩餘 9 位為數值位。負數以二進制補數形式表達。
        'Places? places 參數為使用的字元數。如省略 places，函數將自動決定所需的最少字元數 places 為任意正整數。如果必要，函數將用前置 0 補足 places 以返回指定的字元數。
        '如果 number 是分數，截尾取整。如果 places 不是整數，截尾取整。
        'number 及 places 可以是表錶達式、單元格引用、常量或函數。
        Dim b(1) As String
        Dim Number
        Dim varnum, arrlen, Bnum As Integer
        On Error GoTo ERR1
        If Not IsNumeric(args(0)) Then If ClassifyLiteral(args(0)) <> 1 Then Return 0
        arrlen = UBound(args)
        If Len(args(0)) > 10 Then Return 0
        b(0) = args(0)
        Number = BIN2DEC(b)
        Number = Oct(Number)
        ' For a negative ten-bit input only the last five characters of the Oct result are kept,
        ' and a fixed prefix string is put in front of them.
        If Len(args(0)) = 10 Then If Left(args(0), 1) = 1 Then Number = 9670.ToString & Right(Number, 5)
        If arrlen >= 2 Then
            If Not (IsNumeric(args(1))) Then If ClassifyLiteral(args(1)) <> 1 Then Return 0
            If args(1) < 0 Then Return 0
            If Not (Len(args(0)) = 10 And Left(args(0), 1) = 1) Then
                ' The width rules match BIN2HEX: places below the octal length returns 0, and a
                ' larger one prepends one pad string per missing character.
                If Fix(args(1)) < Len(Number) Then Return 0
                If Fix(args(1)) > Len(Number) Then
                    Bnum = Fix(args(1)) - Len(Number)
                    For varnum = 1 To Bnum
                        Number = 9684.ToString & Number
                    Next
                End If
            End If
        End If
        Return Number
ERR1:
        Return 0
    End Function
    Function COMPLEX(ParamArray args())
        '以實係數和虛係數將複數轉換為 x + yi 或 x + yj 文本格式
        '語法COMPLEX(real_num, i_num, suffix)
        'real_num? real_num 為複數的實部。
        'i_num? i_num 為複數的虛部。
        'suffix? suffix 用來指定複數虛部的字尾。如果將 suffix 省略，則假設為“i”。
        'real_num、i_num 及 suffix 可為表錶達式、單元格引用、常量或函數。
        Dim real_num, i_num, suffix
        On Error GoTo ERR1
        If Not IsArray(args) Then Return 0
        Dim arrlen As Integer
        arrlen = UBound(args)
        If Not IsNumeric(args(0)) Then If ClassifyLiteral(args(0)) <> 1 Then Return 0
        real_num = args(0)
        If Not (IsNumeric(args(1))) Then If ClassifyLiteral(args(1)) <> 1 Then Return 0
        i_num = args(1)
        ' The suffix is chosen by comparing args(2) with fixed strings; arrlen = 2 counts as
        ' suffix omitted, and any other value returns 0.
        If (arrlen = 2 Or (arrlen > 2 And args(2) = 9690.ToString)) Then
            suffix = 9696.ToString
        ElseIf (arrlen > 2 And args(2) = 9702.ToString) Then
            suffix = 9708.ToString
        Else
            Return 0
        End If

        ' real_num and i_num stay untyped, so numeric text compares with 0 and 1 by value;
        ' coefficients of 0 or 1 are dropped, so 0 and 1 returns just the suffix, and 1 and 0
        ' returns 1.
        If real_num = 0 Then
            If i_num = 0 Then
                Return 0
            ElseIf i_num = 1 Then
                Return suffix
            Else
                Return i_num & suffix
            End If
        ElseIf real_num = 1 Then
            If i_num = 0 Then
                Return 1
            ElseIf i_num = 1 Then
                Return 9714.ToString & suffix
            Else
                Return 9722.ToString & i_num & suffix
            End If
        Else
            ' With i_num 0 only the real part is returned, as text; otherwise fixed separator
            ' strings join the parts.
            If i_num = 0 Then
                Return CStr(real_num)
            ElseIf i_num = 1 Then
                Return real_num & 9730.ToString & suffix
            Else
                Return real_num & 9736.ToString & i_num & suffix
            End If
        End If
ERR1:
        Return 0
    End Function
    Function DEC2BIN(ParamArray args())
        '將十進制數(正數或負數)轉換為二進制數 
        '語法DEC2BIN(number, places)
        'Number? number 是要轉換的十進制數。number 可以是   範圍中的整數，超過此範圍該函數會返回#NUM! 錯誤。負數以二進制補數形式表達。
        'Places? places 參數為使用的字元數。如省略   places，函數將自動決定所需的最少字元數 places   可以是任意正整數。如果必要，函數將用前置 0 補足   places 以返回指定的字元數。 '如果 number 是分數，截尾取整。 '如果 places 不是整數，截尾取整。 'number 及 places 可以是表錶達式、單元格引用、常量或函數。

        Dim binary(9) As String
        Dim Number
        Dim varnum, counter As Integer
        Dim varlen As Long
        On Error GoTo ERR1
        If Not IsNumeric(args(0)) Then If ClassifyLiteral(args(0)) <> 1 Then Return 0
        varlen = UBound(args)
        ' Val reads the number text and Fix truncates it, so 3.9 counts as 3; the range from -512
        ' to 511 is what ten two's-complement bits can hold.
        If Fix(Val(args(0))) < -512 Or Fix(Val(args(0))) > 511 Then Return 0
        Number = Val(args(0))
        ' DEC2BIN doubles as the result builder. Remainders fill binary() least significant first,
        ' and the loop prepends them, so 6 gives remainders 0, 1, 1 and the text "110".
        If Fix(Number) >= 0 Then
            counter = 0
            Do
                binary(counter) = Fix(Number) Mod 2
                Number = Fix(Number) \ 2
                counter = counter + 1
            Loop Until Number = 0
            For varnum = 1 To counter
                DEC2BIN = binary(varnum - 1) & DEC2BIN
            Next
        ElseIf Fix(Number) < 0 Then
            counter = 0
            Number = Math.Abs(Number) - 1
            Number = Fix(Number)
            Do
                binary(counter) = Number Mod 2
                Number = Number \ 2
                counter = counter + 1
            Loop Until Number = 0
            For varnum = 1 To counter
                If binary(varnum - 1) = "1" Then
                    binary(varnum - 1) = "0"
                ElseIf binary(varnum - 1) = "0" Then
                    binary(varnum - 1) = "1"
                End If
                DEC2BIN = binary(varnum - 1) & DEC2BIN
            Next
            If Len(DEC2BIN) < 9 Then
                For varnum = 1 To 9 - Len(DEC2BIN)
                    DEC2BIN = "1" & DEC2BIN
                Next
            End If
            DEC2BIN = "1" & DEC2BIN

        End If


        ' Places is checked only for non-negative input; negative results are always ten
        ' characters and return unpadded.
        If varlen > 1 Then
            If Not IsNumeric(args(1)) Then If ClassifyLiteral(args(1)) <> 1 Then Return 0
            If Val(args(1)) < 0 Then Return 0
            If Fix(Val(args(0))) >= 0 Then
                ' Places below the digit count returns 0; a larger places prepends Fix(places)
                ' minus the length copies of a fixed pad string.
                If Val(args(1)) < Len(DEC2BIN) Then
                    Return 0
                ElseIf Val(args(1)) > Len(DEC2BIN) Then
                    For varnum = 1 To Fix(Val(args(1))) - Len(DEC2BIN)
                        DEC2BIN = 9788.ToString & DEC2BIN
                    Next
                End If
            End If


        End If

        Return DEC2BIN
ERR1:
        Return 0
    End Function
#If False Then ' one copy is built: the fuller one in 062_ESCal3/src/FSet.vb
    Function TEXT(ParamArray args())
        '將數值轉換為按指定數字格式表示的文本 
        '語法TEXT(value, format_text)
        'Value
        'Value? value 為數值、計算結果為數值的公式，或對包含數值的單元格的引用。


        'Format_text
        'Format_text? format_text 是“單元格格式”對話框中“數字”標簽下“類別”列表框中的文

        Dim Varnum As Integer
        Dim value, format_text As String
        Dim dttimes() As String
        Dim timevalue
        On Error GoTo ERR1
        If Not IsArray(args) Then Return ""
        Dim arrlen
        arrlen = UBound(args)
        If arrlen < 1 Then Return ""
        value = args(0)
        ClassifyLiteral(value)
        timevalue = value
        If arrlen < 1 Then Return timevalue
        format_text = args(1)
        ClassifyLiteral(format_text)

        If IsNumeric(timevalue) Then
            Return Format(CType(timevalue, Double), format_text)

        ElseIf IsDate(timevalue) Then
            format_text = format_text.Replace("[", "")
            format_text = format_text.Replace("]", "")
            format_text = format_text.Replace("昀", "-")
            format_text = format_text.Replace("秋", "/")
            dttimes = format_text.Split(":")
            For Varnum = 0 To dttimes.Length - 1
                If dttimes(Varnum).Contains("時") OrElse dttimes(Varnum).Contains("分") Then
                    If dttimes(Varnum).Length <= 2 Then
                        dttimes(Varnum) = dttimes(Varnum).Replace("m", "mm")
                    Else
                        dttimes(Varnum) = dttimes(Varnum).Replace("mm", "mm")
                    End If
                End If
            Next
            format_text = ""
            For Varnum = 0 To dttimes.Length - 1
                format_text = format_text & ":" & dttimes(Varnum)
            Next
            format_text = format_text.Substring(1)
            Return Format(CType(timevalue, Date), format_text)
        Else
            Return Format(timevalue, format_text)
        End If

ERR1:
        Return timevalue
    End Function
#End If
    Function WEEKNUM(ParamArray args())
        '返回一個數字，該數字代表一年中的第幾周。
        'WEEKNUM(serial_num, return_type)
        'Serial_num
        'Serial_num 代表一周內的日期。
        'Return_type
        'Return_type 為一數字，確定以哪一天開始為一周的第一天。默認值為 1。
        '返回值
        'Return_type	周的第一天	Week 1 系
        '1 或省略	        星期日	包含 1 月 1 的一周
        '2	            星期一	包含 1 月 1 的一周
        '11	            星期一	包含 1 月 1 的一周
        '12	            星期二	包含 1 月 1 的一周
        '13	            星期三	包含 1 月 1 的一周
        '14	            星期四	包含 1 月 1 的一周
        '15	            星期五	包含 1 月 1 的一周
        '16	            星期六	包含 1 月 1 的一周
        '17	            星期日	包含 1 月 1 的一周
        '21	            星期一	ISO 8601
        Dim dt As DateTime
        Dim weekCount As Integer
        Dim starttday, shift As Integer
        starttday = 0
        On Error GoTo ERR1
        If Not IsArray(args) Then Return 0
        Dim arrlen As Integer
        Dim value As Object
        Dim returntype As Integer
        arrlen = UBound(args)
        value = args(0)
        ' Input that is neither a date nor ClassifyLiteral type 2 leaves weekCount at 0.
        If IsDate(value) OrElse ClassifyLiteral(value) = 2 Then
            value = CType(value, DateTime)
            shift = 1
            ' starttday + 1 is passed to Weekday as its first day of week, so 0 means Sunday, 1
            ' Monday, up to 6 Saturday; a return_type not listed keeps 0.
            If arrlen > 1 Then
                returntype = CInt(args(1))
                If returntype = 2 Or returntype = 11 Then
                    starttday = 1

                ElseIf returntype > 11 And returntype < 18 Then
                    Select Case returntype
                        Case 12
                            starttday = 2
                        Case 13
                            starttday = 3
                        Case 14
                            starttday = 4
                        Case 15
                            starttday = 5
                        Case 16
                            starttday = 6
                        Case 17
                            starttday = 0
                    End Select
                ElseIf returntype = 21 Then

                    starttday = 1
                    shift = 2
                End If

            Else
                starttday = 0
            End If

            weekCount = 0
            If shift = 1 Then
                ' dt is the first day of week 2, found by adding 8 minus Jan 1's weekday to Jan 1.
                ' If Jan 1 is a Wednesday and weeks start Sunday, Weekday gives 4 and dt is Jan 5;
                ' Jan 3 is -2 days away and falls in week 1, and Jan 12 is 7 days away, giving 2 +
                ' 1 = 3.
                dt = DateAdd(DateInterval.Day, 8 - Weekday(DateSerial(Year(value), 1, 1), starttday + 1), DateSerial(Year(value), 1, 1))
                shift = DateDiff(DateInterval.Day, dt, CType(value, DateTime), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                If shift < 0 Then
                    weekCount = 1
                Else
                    weekCount = 2 + shift \ 7
                End If
            ElseIf shift = 2 Then
                weekCount = 0
            End If

        End If
        Return weekCount
ERR1:
        Return 0
    End Function

    Function LARGE(ParamArray args())
        '返回數據組中第 K 個最大值。使用此函數可按相對標准來選擇數值。 
        '語法LARGE(array, k)
        'Array? array 為需要從中選擇第 k 個最大值的數組或數據區域。
        'K? k 為返回值在數組或數據序列的位置(從最大值開始)。

        Dim arrlen As Long
        Dim k As Long
        On Error GoTo ERR1
        Dim varArr As Collection, varnum As Long
        ' The last slot is not read: args(arrlen - 1) is k and args(0) through args(arrlen - 2)
        ' are the values.
        arrlen = UBound(args)
        ' Setting the return variable to an empty string first makes every early exit and ERR1
        ' return "" instead of 0.
        LARGE = ""
        If Not IsNumeric(args(arrlen - 1)) Then Return LARGE
        k = CLng(args(arrlen - 1))
        ' k cannot be zero or exceed the number of value slots; non-numeric values are dropped
        ' later, so it is checked again against the actual count.
        If k = 0 Or k > arrlen - 1 Then Return LARGE
        If arrlen = 1 Then
            Return args(0)
        Else
            varArr = New Collection
            ' Only numeric values go into the Collection, each converted to Double before
            ' InsertSorted places it.
            For varnum = 0 To arrlen - 2
                If IsNumeric(args(varnum)) Then
                    InsertSorted(varArr, CType(args(varnum), Double))
                End If
            Next
            If k > varArr.Count Then
                Return LARGE

            End If

            ' Collection indexes start at 1. For 5 items and k = 2, this takes item 4. That is the
            ' k-th largest only if InsertSorted keeps the items in ascending order.
            Return varArr.Item(varArr.Count - k + 1)
        End If

ERR1:
        Return LARGE
    End Function
End Class
