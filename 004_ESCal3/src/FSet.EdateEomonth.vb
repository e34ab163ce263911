' These functions shift a start date by a whole number of months, spreadsheet style: EDATE keeps
' the day of month and EOMONTH returns the last day of the target month. Each one checks that
' args(0) is a date and args(1) is a number, either directly or through ClassifyLiteral. It then
' splits the date, folds the month offset into a year and month, and sets the day. The result is
' rebuilt as "y-m-d" text and parsed by CDate, and bad input or any runtime error returns 0.
Option Strict Off
Option Explicit On

Partial Public Class FSet

    Public Function EDATE(ParamArray args() As Object) As Object

        Dim DD(2) As Object
        Dim dat(2) As Object
        On Error GoTo ERR_RTN
        ''EDATE(start-date,months)
        If IsArray(args) = False Then
            EDATE = 0
            Exit Function
        End If

        Dim tp As Object
        tp = args(0)
        If IsDate(tp) = False Then
            If ClassifyLiteral(tp) <> DATATYPE.dataDate Then
                EDATE = 0
                Exit Function
            End If
        End If
        DD(0) = DateAndTime.Year(tp)
        DD(1) = DateAndTime.Month(tp)
        DD(2) = DateAndTime.Day(tp)

        tp = args(1)
        If IsNumeric(tp) = False Then
            If ClassifyLiteral(tp) <> DATATYPE.dataNumber Then
                EDATE = 0
                Exit Function
            End If
        End If

        Dim mths As Integer
        Dim yrs As Integer
        ' Fix truncates toward zero, so 2.9 becomes 2 and -1.5 becomes -1.
        mths = Fix(tp)
        Dim x As Object
        x = DD(1) + mths
        ' Integer division and Mod keep the sign of x. For month 11 plus 3, x is 14, giving yrs 1
        ' and mths 2, which is February of the next year. For month 1 minus 3, x is -2, giving yrs
        ' 0 and mths -2, and the negative branch turns that into October of the previous year.
        yrs = x \ 12
        mths = x Mod 12
        If x < 0 Then
            dat(0) = DD(0) + yrs - 1
            dat(1) = 12 + mths
        Else
            dat(0) = DD(0) + yrs
            dat(1) = mths
        End If
        dat(2) = DD(2)
        ' A result of mths 0 means December of the year before. For example, month 9 plus 3 gives
        ' x 12 and yrs 1, which becomes December of the same year.
        If dat(1) = 0 Then
            dat(0) = dat(0) - 1
            dat(1) = 12
        End If
        Dim Leap As Boolean
        If ((dat(0) Mod 4 = 0) And (dat(0) Mod 100 <> 0)) Or dat(0) Mod 400 = 0 Then
            Leap = True
        Else
            Leap = False
        End If

        If (DD(1) = 2 And DD(2) = 29) AndAlso (Leap = False And dat(1) = 2) Then
            dat(2) = 28
        End If
        ' The day is clamped to the target month's length, so 31 March plus one month becomes 30
        ' April.
        If dat(2) > DateTime.DaysInMonth(CInt(dat(0)), CInt(dat(1))) Then
            dat(2) = DateTime.DaysInMonth(CInt(dat(0)), CInt(dat(1)))
        End If

        If DD(2) = 31 Then

            ' The month is wrapped in commas so that month 1 is not found inside 11.
            If InStr(lSmlDate, "," & dat(1) & ",") Then
                dat(2) = 30
            ElseIf dat(1) = 2 Then
                If Leap = True Then
                    dat(2) = 29
                Else
                    dat(2) = 28
                End If
            End If

        End If


        Dim dts As String
        dts = dat(0) & "-" & dat(1) & "-" & dat(2)

        EDATE = CDate(dts)
        Exit Function

' A missing second argument or an invalid built date lands here and returns 0.
ERR_RTN:
        EDATE = 0

    End Function
    Public Function EOMONTH(ParamArray args() As Object) As Object


        Dim DD(2) As Object
        Dim dat(2) As Object
        On Error GoTo ERR_RTN
        ''EOMONTH(start-date,months)
        If IsArray(args) = False Then
            EOMONTH = 0
            Exit Function
        End If

        Dim tp As Object
        tp = args(0)
        If IsDate(tp) = False Then
            If ClassifyLiteral(tp) <> DATATYPE.dataDate Then
                EOMONTH = 0
                Exit Function
            End If
        End If
        DD(0) = DateAndTime.Year(tp)
        DD(1) = DateAndTime.Month(tp)
        DD(2) = DateAndTime.Day(tp)

        tp = args(1)
        If IsNumeric(tp) = False Then
            If ClassifyLiteral(tp) <> DATATYPE.dataNumber Then
                EOMONTH = 0
                Exit Function
            End If
        End If

        Dim mths As Integer
        Dim yrs As Integer
        mths = Fix(tp)
        Dim x As Object
        ' This uses the same month normalization as EDATE.
        x = DD(1) + mths
        yrs = x \ 12
        mths = x Mod 12
        If x < 0 Then
            dat(0) = DD(0) + yrs - 1
            dat(1) = 12 + mths
        Else
            dat(0) = DD(0) + yrs
            dat(1) = mths
        End If

        If dat(1) = 0 Then
            dat(0) = dat(0) - 1
            dat(1) = 12
        End If
        Dim Leap As Boolean
        If ((dat(0) Mod 4 = 0) And (dat(0) Mod 100 <> 0)) Or dat(0) Mod 400 = 0 Then
            Leap = True
        Else
            Leap = False
        End If
        Dim s1, s2 As String
        s2 = lSmlDate
        s1 = lBigDate
        ' Membership in lBigDate or lSmlDate sets the last day to 31 or 30.
        If InStr(s1, dat(1)) Then
            dat(2) = 31
        ElseIf InStr(s2, dat(1)) Then
            dat(2) = 30
        End If
        ' February is decided last, so leap years get 29 whatever the lists matched.
        If dat(1) = 2 Then
            If Not Leap Then
                dat(2) = 28
            Else
                dat(2) = 29
            End If
        End If

        Dim dts As String
        dts = dat(0) & "-" & dat(1) & "-" & dat(2)

        EOMONTH = CDate(dts)
        Exit Function

ERR_RTN:
        EOMONTH = 0

    End Function

End Class
