' Computes a year fraction between two dates and converts a binary digit string to an integer,
' each taking a ParamArray of loosely typed arguments. Each returns 0 when an input fails
' validation or a runtime error is raised. Inputs that fail IsDate or IsNumeric are still accepted
' when ClassifyLiteral returns 2 for dates or 1 for numbers. YEARFRAC converts both dates, picks a
' day-count basis and divides a day count by a year length, handing the 30/360 bases to DAYS360.
' BIN2DEC reads up to ten digits, treating a ten-digit leading 1 as a two's-complement sign bit.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class FSet

    'YEARFRAC -----------------------------------------------------------------------------'
    Public Function YEARFRAC(ByVal ParamArray args() As Object) As Object
        Dim s As Integer
        Dim d(2) As String
        Dim tS(2) As String
        Dim tE(2) As String
        Dim YEARFRACt As Object = Nothing
        ' Any error after this point, including CDate failing on an unreadable date, lands at
        ' ErrLine and returns 0.
        On Error GoTo ErrLine

        YEARFRAC = 0
        If Not IsArray(args) Then Exit Function
        '開始日期
        s = UBound(args)
        Dim SDATE
        SDATE = args(0)
        If Not IsDate(SDATE) Then
            If ClassifyLiteral(SDATE) <> 2 Then Exit Function
        End If
        ' Strings matching these digit patterns are rebuilt as their last two characters, five
        ' characters from position 3, then their first two. The next block tests the rebuilt
        ' string again, so both can apply.
        If SDATE Like "########" Or SDATE Like "#######" Or SDATE Like "000#####" Or SDATE Like "00######" Or SDATE Like "000#/##/##" Or SDATE Like "00#/##/##" Or SDATE Like "000#.##.##" Or SDATE Like "00#.##.##" Or SDATE Like "00#-##-##" Or SDATE Like "000#-##-##" Or SDATE Like "00####" Or SDATE Like "000####" Then
            tS(0) = VB.Left(SDATE, 2)
            tS(1) = VB.Mid(SDATE, 3, 5)
            tS(2) = VB.Right(SDATE, 2)
            SDATE = tS(2) & tS(1) & tS(0)
        End If
        If SDATE Like "#######" Or SDATE Like "########" Or SDATE Like "000######" Or SDATE Like "00########" Or SDATE Like "000#/##/##" Or SDATE Like "00#/##/##" Or SDATE Like "000#.##.##" Or SDATE Like "00#.##.##" Or SDATE Like "00#-##-##" Or SDATE Like "000#-##-##" Or SDATE Like "000#####" Or SDATE Like "00####" Then
            tS(0) = VB.Left(SDATE, 1)
            tS(1) = VB.Mid(SDATE, 2, 5)
            tS(2) = VB.Right(SDATE, 2)
            SDATE = tS(2) & tS(1) & tS(0)
        End If
        SDATE = CDate(SDATE)
        '結束日期
        Dim EDATE
        EDATE = args(1)
        If Not IsDate(EDATE) Then
            If ClassifyLiteral(EDATE) <> 2 Then Exit Function
        End If
        If EDATE Like "########" Or EDATE Like "#######" Or EDATE Like "000#####" Or EDATE Like "00######" Or EDATE Like "000#/##/##" Or EDATE Like "00#/##/##" Or EDATE Like "000#.##.##" Or EDATE Like "00#.##.##" Or EDATE Like "00#-##-##" Or EDATE Like "000#-##-##" Or EDATE Like "00####" Or EDATE Like "000####" Then
            tE(0) = VB.Left(EDATE, 2)
            tE(1) = VB.Mid(EDATE, 3, 5)
            tE(2) = VB.Right(EDATE, 2)
            EDATE = tE(2) & tE(1) & tE(0)
        End If
        If EDATE Like "#######" Or EDATE Like "########" Or EDATE Like "000######" Or EDATE Like "00########" Or EDATE Like "000#/##/##" Or EDATE Like "00#/##/##" Or EDATE Like "000#.##.##" Or EDATE Like "00#.##.##" Or EDATE Like "00#-##-##" Or EDATE Like "000#-##-##" Or EDATE Like "000#####" Or EDATE Like "00####" Then
            tE(0) = VB.Left(EDATE, 1)
            tE(1) = VB.Mid(EDATE, 2, 5)
            tE(2) = VB.Right(EDATE, 2)
            EDATE = tE(2) & tE(1) & tE(0)
        End If
        EDATE = CDate(EDATE)

        If s > 2 Then
            If Not IsNumeric(args(2)) Then
                If ClassifyLiteral(args(2)) <> 1 Then Exit Function
            End If
            ' Fix truncates toward zero, so a basis of 3.9 counts as 3, and anything outside 0
            ' through 4 returns 0.
            If Fix(args(2)) < 0 Or Fix(args(2)) > 4 Then Exit Function
        End If
        ' Basis 0 passes both dates and method flag 0 to DAYS360 as strings and divides its day
        ' count by 360.
        If s = 2 OrElse (s > 2 AndAlso Fix(args(2)) = 0) Then
            d(0) = SDATE
            d(1) = EDATE
            d(2) = 0
            Dim n As Integer = DAYS360(d)
            YEARFRACt = n / 360#
        End If

        If s > 2 Then
            Select Case Fix(args(2))
                Case 1
                    ' The divisor is 366 only when both dates fall in one leap year (divisible by
                    ' 4 and not 100, or by 400). For example, 1 Jan to 2 Jul 2024 is 183 days, and
                    ' 183/366 = 0.5. DateDiff is negative when the end precedes the start.
                    If VB.Year(SDATE) = VB.Year(EDATE) Then
                        If VB.Year(SDATE) Mod 4 = 0 And VB.Year(SDATE) Mod 100 <> 0 Or VB.Year(SDATE) Mod 400 = 0 Then
                            s = DateDiff("d", SDATE, EDATE)
                            YEARFRACt = s / 366
                        Else
                            s = DateDiff("d", SDATE, EDATE)
                            YEARFRACt = s / 365
                        End If
                    Else
                        s = DateDiff("d", SDATE, EDATE)
                        YEARFRACt = s / 365
                    End If
                ' Bases 2 and 3 divide the actual day count, reusing s, by 360 and 365
                ' respectively.
                Case 2
                    s = DateDiff("d", SDATE, EDATE)
                    YEARFRACt = s / 360
                Case 3
                    s = DateDiff("d", SDATE, EDATE)
                    YEARFRACt = s / 365
                Case 4
                    ' Same 30/360 count as basis 0, but with DAYS360's method flag set to 1.
                    d(0) = SDATE
                    d(1) = EDATE
                    d(2) = 1
                    s = DAYS360(d)
                    YEARFRACt = s / 360
            End Select
        End If
        YEARFRAC = YEARFRACt
        Exit Function
ErrLine:
        YEARFRAC = 0
    End Function
    'BIN2DEC BIN2DEC BIN2DEC  BIN2DEC --------------------------------------------------------'

    Public Function BIN2DEC(ByVal ParamArray args() As Object) As Object
        Dim B0 As Boolean
        On Error GoTo ErrHandle

        If Not IsNumeric(args(0)) Then
            If ClassifyLiteral(args(0)) <> 1 Then BIN2DEC = 0 : Exit Function
        End If
        Dim LN As Integer
        ' Length is taken from the argument's text form, and anything over ten characters returns
        ' 0.
        LN = VB.Len(args(0))

        If LN > 10 Then BIN2DEC = 0 : Exit Function
        Dim t(LN - 1), d, a As Integer
        If LN < 10 Then
            B0 = False
        ElseIf LN = 10 Then
            ' A ten-digit input uses its first digit as the sign: CBool("1") is True and
            ' CBool("0") is False.
            B0 = CBool(VB.Left(args(0), 1))
        End If
        d = 0
        If Not B0 Then
            If LN < 10 Then
                ' Each digit doubles the running total and is then added, so "1011" gives 1, 2, 5,
                ' 11.
                For a = 0 To LN - 1
                    d = d * 2 + Val(VB.Mid(args(0), a + 1, 1))
                Next
                BIN2DEC = d
            ElseIf LN = 10 Then
                ' A ten-digit positive value skips its sign digit and reads the remaining nine.
                For a = 1 To LN - 1
                    d = d * 2 + Val(VB.Mid(args(0), a + 1, 1))
                Next
                BIN2DEC = d
            End If
        Else
            ' Two's complement: invert the nine value bits, add one and negate. "1111111110"
            ' inverts to 000000001, plus one is 2, giving -2.
            For a = 1 To LN - 1
                t(a) = Val(VB.Mid(args(0), a + 1, 1))
                Select Case t(a)
                    Case 1
                        t(a) = 0
                    Case 0
                        t(a) = 1
                End Select
                d = d * 2 + t(a)
            Next
            d = d + 1
            BIN2DEC = CInt("-" & CStr(d))
        End If

        Exit Function
' Any error, such as a missing argument, returns 0.
ErrHandle:
        BIN2DEC = 0
    End Function

End Class
