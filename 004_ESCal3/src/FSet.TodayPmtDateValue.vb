' Provides spreadsheet-style functions that each take a loose ParamArray of Object arguments and
' return an Object: a Korean sentence stating today's date, a loan payment, a date-to-serial
' conversion and a 360-day-year day count. Each function sets On Error GoTo, so a runtime failure
' returns a fallback (0, or a message for TODAY) instead of raising. Argument coercion follows one
' scheme: a numeric argument that fails IsNumeric and is not classified 1 by ClassifyLiteral
' becomes 0, while a date argument that fails IsDate and is not classified 2 ends the call with 0.
' The functions share no fields.
Partial Public Class FSet


    ''' <summary>
    ''' 전체 날짜를 표시한다.
    ''' </summary>
    Public Function TODAY(ByVal ParamArray args() As Object) As Object

        ' Any arguments are ignored; the yyyy년MM월dd일 format gives a four-digit year and two-digit
        ' month and day inside a fixed sentence.
        On Error GoTo ErrHandle
        TODAY = "오늘 날짜는 " & Format(Date.Today, "yyyy년MM월dd일") & " 입니다."

        Exit Function

ErrHandle:
        ' The fallback uses the default string conversion of Date.Today instead of the custom
        ' format.
        TODAY = "날짜 오류: " & Date.Today & " 입니다."

    End Function
    ''' <summary>
    ''' r = PMT(금리, 기간, 대출금, 잔액, 만기=0)
    ''' </summary>

    Public Function PMT1(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrHandle

        Dim arg_cnt As Integer
        Dim rate1 As Double
        Dim nper1 As Double
        Dim pv1 As Double
        Dim fv1 As Object
        Dim ptype1 As Object
        Dim vArg As Object

        ' The IsArray check and the count check below return 0 before any argument is read.
        If (IsArray(args) = False) Then
            PMT1 = 0
            Exit Function
        End If

        ' UBound is the highest index, so arg_cnt is the argument count minus one; rate, nper and
        ' pv are required, and an empty ParamArray gives -1, which also returns 0.
        arg_cnt = UBound(args)

        If (arg_cnt < 2) Then
            PMT1 = 0
            Exit Function
        End If

        ' A value that passes either check is assigned to a Double by implicit conversion; if that
        ' conversion throws, the handler returns 0.
        vArg = args(0)
        If IsNumeric(vArg) = False Then
            If (ClassifyLiteral(vArg) <> 1) Then
                vArg = 0
            End If
        End If
        rate1 = vArg
        vArg = args(1)
        If IsNumeric(vArg) = False Then
            If (ClassifyLiteral(vArg) <> 1) Then
                vArg = 0
            End If
        End If
        nper1 = vArg
        vArg = args(2)
        If IsNumeric(vArg) = False Then
            If (ClassifyLiteral(vArg) <> 1) Then
                vArg = 0
            End If
        End If
        pv1 = vArg
        ' With no fourth argument (arg_cnt below 3) the future value defaults to 0.
        If (arg_cnt < 3) Then
            vArg = 0
        Else
            vArg = args(3)
            If IsNumeric(vArg) = False Then
                If (ClassifyLiteral(vArg) <> 1) Then
                    vArg = 0
                End If
            End If
        End If
        fv1 = vArg
        ' With no fifth argument the payment timing defaults to 0, the end of each period.
        If (arg_cnt < 4) Then
            vArg = 0
        Else
            vArg = args(4)
            If IsNumeric(vArg) = False Then
                If (ClassifyLiteral(vArg) <> 1) Then
                    vArg = 0
                End If
            End If
        End If
        ptype1 = vArg


        ' Financial.Pmt gives the payment with the sign opposite to pv, e.g. rate 0.01, nper 12,
        ' pv 1000 gives about -88.85.
        PMT1 = Financial.Pmt(rate1, nper1, pv1, CObj(fv1), ptype1)

        Exit Function

ErrHandle:


        PMT1 = 0

    End Function
    ''' <summary>
    ''' r = DATEVALUE("20120304")
    ''' </summary>

    Public Function DATEVALUE1(ByVal ParamArray args() As Object) As Object

        On Error GoTo ErrHandle

        Dim vDate As Object
        Dim vDate1() As String = New String(2) {}
        Dim aDate As Object

        ' args(0) is read without a length check; a call with no arguments raises and the handler
        ' returns 0.
        vDate = args(0)
        If IsDate(vDate) = False Then
            If (ClassifyLiteral(vDate) <> 2) Then
                DATEVALUE1 = 0
                Exit Function
            End If
        End If

        ' The text is split into its first two characters, a middle part and its last two
        ' characters and joined in the same order, e.g. "2012.03.04" gives "20", "12.03." and
        ' "04".
        If (vDate Like "[12][0-9][0-9][0-9].*.*" Or _
            vDate Like "[12][0-9][0-9][0-9][/]*[/]*" Or _
            vDate Like "[12][0-9][0-9][0-9][년]*[월]*" Or _
            vDate Like "[12][0-9][0-9][0-9].*.*" Or _
            vDate Like "[12][0-9][0-9][0-9][/]*[/]*" Or _
            vDate Like "[12][0-9][0-9][0-9][년]*[월]*" Or _
            vDate Like "[12][0-9][0-9][0-9]*[일]" Or _
            vDate Like "[12][0-9][0-9][0-9].*.*[일]" Or _
            vDate Like "[12][0-9][0-9][0-9][/]*[/]*[-]" Or _
            vDate Like "[12][0-9][0-9][0-9][년]*[월]*[일]" Or _
            vDate Like "[12][0-9][0-9][0-9][년]*[월]*[일]" Or _
            vDate Like "[12][0-9][0-9][0-9][년]*[월]*[일]") Then

            vDate1(0) = Left(vDate, 2)
            vDate1(1) = Mid(vDate, 3, Len(CStr(vDate)) - 4)
            vDate1(2) = Right(vDate, 2)
            vDate = vDate1(0) & vDate1(1) & vDate1(2)
        End If
        ' For text starting with a two-digit 1x or 2x prefix, the first character, five characters
        ' from position 2 and the last two characters are joined in reverse order: last, middle,
        ' first.
        If (vDate Like "[12][0-9].*.*" Or _
            vDate Like "[12][0-9][/]*[/]*" Or _
            vDate Like "[12][0-9][년]*[월]*" Or _
            vDate Like "[12][0-9].*.*" Or _
            vDate Like "[12][0-9][/]*[/]*" Or _
            vDate Like "[12][0-9][년]*[월]*" Or _
            vDate Like "[12][0-9]*[일]" Or _
            vDate Like "[12][0-9].*.*[일]" Or _
            vDate Like "[12][0-9][/]*[/]*[-]" Or _
            vDate Like "[12][0-9][년]*[월]*[일]" Or _
            vDate Like "[12][0-9][년]*[월]*[일]" Or _
            vDate Like "[12][0-9][년]*[월]*[일]") Then

            vDate1(0) = Left(vDate, 1)
            vDate1(1) = Mid(vDate, 2, 5)
            vDate1(2) = Right(vDate, 2)
            vDate = vDate1(2) & vDate1(1) & vDate1(0)

        End If

        ' CDate parses with the current culture; text it cannot parse goes to the handler and
        ' yields 0, otherwise the parsed date is rendered as a string for ToSerialDate.
        aDate = CDate(vDate)
        DATEVALUE1 = ToSerialDate(CStr(aDate))

        Exit Function

ErrHandle:


        DATEVALUE1 = 0


    End Function
    ''' <summary>
    ''' a = 360일을 기준으로 기간을 구한다.
    ''' </summary>

    Public Function DAYS360(ByVal ParamArray args() As Object) As Object

        On Error GoTo ErrHandle

        Dim arg_cnt As Integer
        Dim vDate1 As Date
        ' ny1 and ny2 hold year, month and day so each part can be adjusted on its own before the
        ' final formula.
        Dim ny1() As Object = New Object(2) {}
        Dim vDate2 As Date
        Dim ny2() As Object = New Object(2) {}
        Dim u_day As Object
        Dim mSub1 As Boolean
        Dim u_day1() As String = New String(2) {}

        If (IsArray(args) = False) Then
            DAYS360 = 0
            Exit Function
        End If

        ' arg_cnt 1 means two dates were given; 2 or more means a third, method argument is
        ' present.
        arg_cnt = UBound(args)

        '----1st----
        vDate1 = args(0)
        ' vDate1 is a Date, so the assignment above already converts args(0); a value that cannot
        ' convert raises and returns 0.
        If IsDate(vDate1) = False Then
            If (ClassifyLiteral(vDate1) <> 2) Then
                DAYS360 = 0
                Exit Function
            End If
        End If

        ' When the date's text matches, it is rebuilt from its last two characters, five
        ' characters from position 3 and its first two characters and parsed again with CDate.
        If (vDate1 Like "[12]#########.*.*" Or _
    vDate1 Like "[12]#########[/]*[/]*" Or _
    vDate1 Like "[12]#########[년]*[월]*" Or _
    vDate1 Like "[12]#########.*.*[일]" Or _
    vDate1 Like "[12]########[/]*[/]*[-]" Or _
    vDate1 Like "[12]########[년]*[월]*[일]" Or _
    vDate1 Like "[12]########[년]*[월]*[일]" Or _
    vDate1 Like "[12]########[년]*[월]*[일]" Or _
    vDate1 Like "[12]########[년]*[월]*[일]" Or _
    vDate1 Like "[12]########[년]*[월]*[일]" Or _
    vDate1 Like "[12]########[년]*[월]*[일]" Or _
    vDate1 Like "[12]########[년]*[월]*[일]" _
    ) Then
            '입력값 : 20110720 ,➞2011.07.20 ,2011/07/20 ,2011년07월20일
            '입력값 : 20110720일 ,➞2011.07.20일 ,2011/07/20일 ,2011년07월20일
            u_day1(0) = Left(vDate1, 2)
            u_day1(1) = Mid(vDate1, 3, 5)
            u_day1(2) = Right(vDate1, 2)
            vDate1 = CDate(u_day1(2) & u_day1(1) & u_day1(0))
        End If

        ny1(0) = Year(vDate1)
        ny1(1) = Month(vDate1)
        ny1(2) = Day(vDate1)


        '----2nd----
        vDate2 = args(1)
        If IsDate(vDate2) = False Then
            If (ClassifyLiteral(vDate2) <> 2) Then
                DAYS360 = 0
                Exit Function
            End If
        End If

        If (vDate2 Like "[12]#########.*.*" Or _
            vDate2 Like "[12]#########[/]*[/]*" Or _
            vDate2 Like "[12]#########[년]*[월]*" Or _
            vDate2 Like "[12]#########.*.*[일]" Or _
            vDate2 Like "[12]########[/]*[/]*[-]" Or _
            vDate2 Like "[12]########[년]*[월]*[일]" Or _
            vDate2 Like "[12]########[년]*[월]*[일]" Or _
            vDate2 Like "[12]########[년]*[월]*[일]" Or _
            vDate2 Like "[12]########[년]*[월]*[일]" Or _
            vDate2 Like "[12]########[년]*[월]*[일]" Or _
            vDate2 Like "[12]########[년]*[월]*[일]" Or _
            vDate2 Like "[12]########[년]*[월]*[일]" _
            ) Then
            '입력값 : 20110720 ,➞2011.07.20 ,2011/07/20 ,2011년07월20일
            '입력값 : 20110720일 ,➞2011.07.20일 ,2011/07/20일 ,2011년07월20일
            u_day1(0) = Left(vDate2, 2)
            u_day1(1) = Mid(vDate2, 3, 5)
            u_day1(2) = Right(vDate2, 2)
            vDate2 = CDate(u_day1(2) & u_day1(1) & u_day1(0))
        End If

        ny2(0) = Year(vDate2)
        ny2(1) = Month(vDate2)
        ny2(2) = Day(vDate2)


        ' The end day is saved before any adjustment because the February rule below needs the
        ' original value.
        u_day = ny2(2)

        ' Two arguments, or a false third argument, choose this method; a true third argument
        ' chooses the branch further down.
        If (arg_cnt = 1 OrElse (arg_cnt > 1 AndAlso CBool(args(2)) = 0)) Then

            mSub1 = False

            ' A start day of 31 counts as 30 unless the end day is also 31.
            If (ny1(2) = 31 And ny2(2) <> 31) Then
                ny1(2) = 30
            End If

            ' An end day of 31 with a start day below 30 becomes 30 if the start is later,
            ' otherwise it rolls over to day 1 of the next month.
            If (ny2(2) = 31 And ny1(2) < 30) Then
                If (vDate1 > vDate2) Then
                    ny2(2) = 30
                Else
                    ny2(1) = ny2(1) + 1 : ny2(2) = 1
                End If
            ElseIf (ny2(2) = 31 And ny1(2) >= 30) Then
                ny2(2) = 30
                ny1(2) = 30
            End If

            ' When the start is the last day of February (29 in a leap year under the Gregorian
            ' rule, else 28) it counts as 30; if the original end day was 31, the end becomes day
            ' 30 and, when start precedes end, the month roll-over is undone. E.g. day 28 of month
            ' 2 (non-leap) to day 31 of month 3 ends as month 3 day 30, giving 30.
            If (ny1(1) = 2) Then

                If ((ny1(0) Mod 4 = 0 And ny1(0) Mod 100 <> 0) Or ny1(0) Mod 400 = 0) Then
                    If (ny1(2) = 29) Then
                        ny1(2) = 30
                    End If
                    If (u_day = 31 And ny1(2) = 30) Then
                        ny2(2) = 30
                        If (vDate1 < vDate2) Then
                            ny2(1) = ny2(1) - 1
                        End If
                    End If
                Else
                    If (ny1(2) = 28) Then
                        ny1(2) = 30
                    End If
                    If (u_day = 31 And ny1(2) = 30) Then
                        ny2(2) = 30
                        If (vDate1 < vDate2) Then
                            ny2(1) = ny2(1) - 1
                        End If
                    End If
                End If

            End If


        ElseIf (arg_cnt > 1 AndAlso CBool(args(2)) <> 0) Then
            ' With the flag set, any day of 31 simply becomes 30 and February gets no special
            ' handling.
            mSub1 = True

            If (ny1(2) = 31) Then
                ny1(2) = 30
            End If

            If (ny2(2) = 31) Then
                ny2(2) = 30
            End If

        End If


        ' Each year counts 360 days and each month 30; e.g. flag set, day 31 of month 1 to day 31
        ' of month 3 in one year gives 0*360 + 2*30 + (30-30) = 60.
        DAYS360 = (ny2(0) - ny1(0)) * 360 + (ny2(1) - ny1(1)) * 30 + (ny2(2) - ny1(2))

        Exit Function

ErrHandle:


        ' Any conversion or comparison failure returns 0.
        DAYS360 = 0

    End Function

End Class
