' Spreadsheet-style worksheet functions for the calculator class: substring replacement, three
' rounding modes, modulo, date differences, logical AND/OR, and conversion of text to numbers or
' time serials. Each public function takes its inputs as a ParamArray and checks the element count
' against UBound. Inputs are normalised through ClassifyLiteral, and the value is read back from
' the variable passed to it. Where a number is expected its return code must be 1, and where a
' date is expected it must be 2. A failed check or a runtime error gives a fallback result instead
' of an exception: an empty string for most functions, False for And1 and oR1, and "0:00" for
' TimeValue.
Option Strict Off
Option Explicit On
Imports System.Math
Imports CalcHelpers
Partial Public Class FSet

    ''' <summary>
    ''' Replaces IDX1 characters of args(0), starting at position args(1), with args(3). Example:
    ''' "abcdef", 2, 3, "X" gives M1 = "bcd" and M2 = "a". Replace from position 2 returns "Xef", so
    ''' the result is "aXef".
    ''' </summary>
    Public Function Replace1(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc

        Dim rIdx As Integer
        Dim IDX As String
        Dim IDX1 As String
        Dim TGT As String
        Dim RST As String
        Dim M1 As String, M2 As String

        Dim sArg As String

        If Not IsArray(args) Then
            Replace1 = ""
            Exit Function
        End If


        rIdx = UBound(args)
        ' UBound below 4 means fewer than five elements, although only four are read.
        If rIdx < 4 Then
            Replace1 = ""
            Exit Function
        End If

        sArg = args(0)
        Dim tmpOX As Object
        tmpOX = sArg
        ClassifyLiteral(tmpOX)
        sArg = tmpOX

        TGT = sArg

        sArg = args(1)
        tmpOX = sArg
        ClassifyLiteral(tmpOX)
        sArg = tmpOX

        ' A non-numeric start falls back to position 1 and a non-numeric length to 0. Int drops
        ' any fraction, and the value is kept as text that Mid and Left convert back.
        If Not IsNumeric(sArg) Then
            IDX = 1
        Else
            IDX = Int(sArg)
        End If

        sArg = args(2)
        tmpOX = sArg
        ClassifyLiteral(tmpOX)
        sArg = tmpOX


        If Not IsNumeric(sArg) Then
            IDX1 = 0
        Else
            IDX1 = Int(sArg)
        End If

        sArg = args(3)
        tmpOX = sArg
        ClassifyLiteral(tmpOX)
        sArg = tmpOX

        RST = sArg
        M1 = ""
        ' A start below 1 makes Mid or Left raise an error, which lands in ErrFunc and returns an
        ' empty string.
        M1 = Mid(TGT, IDX, IDX1)
        M2 = Left(TGT, IDX - 1)
        ' Replace with a start position returns only the text from that position on, so the
        ' untouched prefix M2 is put back in front. Count 1 limits the change to the first match,
        ' which is the span at the start position itself.
        Replace1 = M2 & Replace(TGT, M1, RST, IDX, 1)
        Exit Function

ErrFunc:

        Replace1 = ""
    End Function
    ''' <summary>
    ''' Same checks and computation as Replace1, giving the same result for the same arguments.
    ''' </summary>
    Public Function ReplaceB(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc

        Dim rIdx As Integer
        Dim IDX As String
        Dim IDX1 As String
        Dim TGT As String
        Dim RST As String
        Dim M1 As String, M2 As String

        Dim sArg As String

        If Not IsArray(args) Then
            ReplaceB = ""
            Exit Function
        End If


        rIdx = UBound(args)
        If rIdx < 4 Then
            ReplaceB = ""
            Exit Function
        End If

        sArg = args(0)
        Dim tmpOX As Object
        tmpOX = sArg
        ClassifyLiteral(tmpOX)
        sArg = tmpOX

        TGT = sArg

        sArg = args(1)
        tmpOX = sArg
        ClassifyLiteral(tmpOX)
        sArg = tmpOX

        If Not IsNumeric(sArg) Then
            IDX = 1
        Else
            IDX = Int(sArg)
        End If

        sArg = args(2)
        tmpOX = sArg
        ClassifyLiteral(tmpOX)
        sArg = tmpOX


        If Not IsNumeric(sArg) Then
            IDX1 = 0
        Else
            IDX1 = Int(sArg)
        End If

        sArg = args(3)
        tmpOX = sArg
        ClassifyLiteral(tmpOX)
        sArg = tmpOX

        RST = sArg
        M1 = ""
        M1 = Mid(TGT, IDX, IDX1)
        M2 = Left(TGT, IDX - 1)
        ReplaceB = M2 & Replace(TGT, M1, RST, IDX, 1)
        Exit Function

ErrFunc:

        ReplaceB = ""
    End Function
    ''' <summary>
    ''' Rounds args(0) half away from zero to args(1) decimal places, and truncates toward zero when
    ''' the digit count is negative. Exactly three elements (UBound 2) are required, though only the
    ''' first two are read.
    ''' </summary>
    Public Function ROUND1(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc

        Dim rChk As Integer
        Dim VAL1 As Object
        Dim cVal As Double

        Dim IP1 As Object, Min1 As Integer

        If Not IsArray(args) Then
            ROUND1 = ""
            Exit Function
        End If

        rChk = UBound(args)
        If rChk <> 2 Then
            ROUND1 = ""
            Exit Function
        End If

        IP1 = args(0)
        ' TryConvertToNumber is given IP1 itself, and the value left in IP1 is then made a Double.
        If Not TryConvertToNumber(IP1) Then
            ROUND1 = ""
            Exit Function
        End If
        IP1 = CDbl(IP1)

        VAL1 = args(1)
        ' A digit count that is not numeric is accepted only when ClassifyLiteral returns 1. CInt
        ' then makes it a whole number.
        If Not IsNumeric(VAL1) Then
            If ClassifyLiteral(VAL1) <> 1 Then
                ROUND1 = ""
                Exit Function
            End If
        End If
        VAL1 = CInt(VAL1)

        ' The sign is set aside so that rounding works on the magnitude; a zero input has sign 0
        ' and returns 0.
        Min1 = Sign(IP1)

        IP1 = Math.Abs(IP1)


        If VAL1 >= 0 Then
            ' Adding 0.5 before Int rounds half up on the magnitude: 1.25 with 1 digit gives 12.5
            ' + 0.5 = 13, then 1.3, and -1.25 gives -1.3.
            IP1 = IP1 * (10 ^ VAL1) + 0.5
            ROUND1 = (Min1 * Int(CDec(IP1))) / (10 ^ VAL1)
        Else
            '** 절사
            IP1 = Int(CDec(IP1))
            ' Subtracting the remainder modulo 10^k clears the last k integer digits: 1234.5 with
            ' -2 becomes 1234, then 1234 - 34 = 1200.
            cVal = IP1 - (IP1 Mod (10 ^ (-1 * VAL1)))
            IP1 = (Min1 * cVal)
            ROUND1 = IP1
        End If
        Exit Function

ErrFunc:

        ROUND1 = ""

    End Function

    ''' <summary>
    ''' Cuts args(0) toward zero at args(1) digits, with the same argument checks and sign handling
    ''' as ROUND1.
    ''' </summary>
    Public Function ROUNDDOWN(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc

        Dim rIdx As Integer
        Dim VAL1 As Object
        Dim cVal As Double

        Dim IP1 As Object, Min1 As Integer

        If Not IsArray(args) Then
            ROUNDDOWN = ""
            Exit Function
        End If

        rIdx = UBound(args)
        If rIdx <> 2 Then
            ROUNDDOWN = ""
            Exit Function
        End If


        IP1 = args(0)
        If Not TryConvertToNumber(IP1) Then
            ROUNDDOWN = ""
            Exit Function
        End If
        IP1 = CDbl(IP1)

        VAL1 = args(1)
        If Not IsNumeric(VAL1) Then
            If ClassifyLiteral(VAL1) <> 1 Then
                ROUNDDOWN = ""
                Exit Function
            End If
        End If
        VAL1 = CInt(VAL1)

        Min1 = Sign(IP1)

        IP1 = Math.Abs(IP1)

        If VAL1 < 0 Then
            ' CInt rounds to the nearest integer, ties to even, before the lower digits are
            ' cleared. So 1299.6 with -2 becomes 1300, while 1234 with -2 becomes 1200.
            IP1 = CInt(IP1)
            cVal = IP1 - (IP1 Mod (10 ^ (-1 * VAL1)))
        Else
            ' For zero or more digits the value comes from RoundToPlaces and is corrected below.
            cVal = RoundToPlaces(IP1, VAL1)
        End If

        '** 절사
        If IP1 < cVal Then
            ' If RoundToPlaces went up, one unit at the kept digit is taken back, so 2.57 for 2.567
            ' becomes 2.56. With negative digits cVal never exceeds IP1, so this never applies.
            cVal = cVal - (10 ^ (-1 * VAL1))
        End If

        ' The saved sign is restored last, so -2.567 is worked as 2.567 and comes back negative.
        IP1 = Min1 * cVal

        ROUNDDOWN = IP1

        Exit Function

ErrFunc:
        ROUNDDOWN = ""

    End Function

    ''' <summary>
    ''' Moves args(0) away from zero at args(1) digits, with the same checks and sign handling as
    ''' ROUNDDOWN.
    ''' </summary>
    Public Function ROUNDUP(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc

        Dim rIdx As Integer
        Dim VAL1 As Object
        Dim cVal As Double

        Dim IP1 As Object, Min1 As Integer
        If Not IsArray(args) Then
            ROUNDUP = ""
            Exit Function
        End If

        rIdx = UBound(args)
        If rIdx <> 2 Then
            ROUNDUP = ""
            Exit Function
        End If


        IP1 = args(0)
        If Not TryConvertToNumber(IP1) Then
            ROUNDUP = ""
            Exit Function
        End If
        IP1 = CDbl(IP1)

        VAL1 = args(1)
        If Not IsNumeric(VAL1) Then
            If ClassifyLiteral(VAL1) <> 1 Then
                ROUNDUP = ""
                Exit Function
            End If
        End If
        VAL1 = CInt(VAL1)

        Min1 = Sign(IP1)

        IP1 = Math.Abs(IP1)

        If VAL1 < 0 Then
            ' With -2, 1234 is cut to 1200 here, and the test below adds 100 to give 1300. A value
            ' already on a multiple, such as 1200, is left as it is.
            IP1 = CInt(IP1)
            cVal = IP1 - (IP1 Mod (10 ^ (-1 * VAL1)))
        Else
            cVal = RoundToPlaces(IP1, VAL1)
        End If

        '** 절사
        If IP1 > cVal Then
            ' One unit at the kept digit is added when the kept value lies below the input,
            ' whether it came from RoundToPlaces or from clearing lower digits.
            cVal = cVal + (10 ^ (-1 * VAL1))
        End If

        IP1 = Min1 * cVal

        ROUNDUP = IP1

        Exit Function

ErrFunc:
        ROUNDUP = ""

    End Function

    ''' <summary>
    ''' Floored remainder of args(0) by args(1), so the result follows the divisor's sign. Exactly
    ''' three elements are required, and the first two are read.
    ''' </summary>
    Public Function MOD1(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc

        Dim Rtn As String
        Dim rIdx As Integer
        Dim cP1 As String
        Dim cP2 As String
        Dim tP1 As Object, tP2 As Object

        If Not IsArray(args) Then
            MOD1 = ""
            Exit Function
        End If

        rIdx = UBound(args)
        If rIdx <> 2 Then
            MOD1 = ""
            Exit Function
        End If

        cP1 = args(0)
        If Not IsNumeric(cP1) Then
            tP1 = cP1
            If ClassifyLiteral(tP1) <> 1 Then
                MOD1 = ""
                Exit Function
            Else
                cP1 = tP1
            End If
        End If

        cP2 = args(1)
        If Not IsNumeric(cP2) Then
            tP2 = cP2
            If ClassifyLiteral(tP2) <> 1 Then
                MOD1 = ""
                Exit Function
            Else
                cP2 = tP2
            End If
        End If

        ' A zero divisor returns an empty string before any division.
        If cP2 = 0 Then
            MOD1 = ""
            Exit Function
        End If

        ' Int floors the quotient: 7 and 3 give 7 - 3*2 = 1, while -7 and 3 give -7 - 3*(-3) = 2.
        ' The number is stored as text in Rtn.
        Rtn = cP1 - ((cP2 * Int(cP1 / cP2)))
        If Rtn <> "" Then
            ' A negative result, as with a negative divisor, gets the character 2 put before its
            ' minus sign: 7 and -3 give -2, returned as "2-2".
            If Left(Rtn, 1) = "-" Then
                Rtn = "2" & Rtn
            End If
        End If

        MOD1 = Rtn

        Exit Function

ErrFunc:
        MOD1 = ""

    End Function

    ''' <summary>
    ''' Gap between the dates in args(0) and args(1) in the unit named by args(2); at least four
    ''' elements are required.
    ''' </summary>
    Public Function DateDIF(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc

        Dim rIdx As Integer
        Dim D1 As String, D2 As String
        Dim IP As String

        Dim tmpX As Object

        If Not IsArray(args) Then
            DateDIF = ""
            Exit Function
        End If

        rIdx = UBound(args)
        If rIdx < 3 Then
            DateDIF = ""
            Exit Function
        End If

        D1 = args(0)
        If Not IsDate(D1) Then
            tmpX = D1
            ' Only a ClassifyLiteral result of 2 is accepted as a date here.
            If ClassifyLiteral(tmpX) <> 2 Then
                DateDIF = ""
                Exit Function
            Else
                D1 = tmpX
            End If
        End If


        D2 = args(1)
        If Not IsDate(D2) Then
            tmpX = D2
            If ClassifyLiteral(tmpX) <> 2 Then
                DateDIF = ""
                Exit Function
            Else
                D2 = tmpX
            End If
        End If

        ' The unit is compared without case, so "d" and "D" both take the DateDIF2 path. Other
        ' text goes to DateDiff as its interval, and an interval DateDiff does not know raises an
        ' error that returns an empty string.
        IP = args(2)

        If UCase(IP) = _
            "D" Then

            DateDIF = DateDIF2(D1, D2)
        Else

            DateDIF = DateDiff(IP, D1, D2)
        End If

        Exit Function

ErrFunc:
        DateDIF = ""

    End Function

    ''' <summary>
    ''' Counts days from bDate to eDate. It takes one off when eDate falls before the day in eDate's
    ''' own year that has bDate's month and day.
    ''' </summary>
    Private Function DateDIF2(ByVal bDate As DateTime, ByVal eDate As DateTime) As Integer
        DateDIF2 = DateDiff("d", bDate, eDate) + _
            IIf(eDate < DateSerial(Year(eDate), Month(bDate), Day(bDate)), -1, 0)
    End Function
    ''' <summary>
    ''' Same count and correction as DateDIF2, measured from BDate to today.
    ''' </summary>
    Private Function ConDate(ByVal BDate As DateTime) As Integer
        Dim eDate As DateTime = Date.Today

        ConDate = DateDiff("d", BDate, eDate) + _
            IIf(eDate < DateSerial(Year(eDate), Month(BDate), Day(BDate)), -1, 0)
    End Function

    ''' <summary>
    ''' Returns True unless an examined element reads as false after ClassifyLiteral and GetBoolVal.
    ''' The loop stops at rIdx - 1, so the last element is not examined, and with one element or
    ''' none the result is True.
    ''' </summary>
    Public Function And1(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc

        Dim tRes As Object
        Dim IDX As Integer

        Dim rIdx As Integer
        Dim cRes1 As Object

        rIdx = UBound(args)
        tRes = True

        For IDX = 0 To rIdx - 1
            cRes1 = args(IDX)
            ClassifyLiteral(cRes1)
            cRes1 = GetBoolVal(cRes1)

            ' The first false value ends the scan; an error in any conversion also gives False.
            If Not (cRes1) Then
                And1 = False
                Exit Function
            End If
        Next

        And1 = tRes

        Exit Function
ErrFunc:
        And1 = False
    End Function

    ''' <summary>
    ''' Scans the same elements as And1 and returns True at the first one GetBoolVal reads as true,
    ''' otherwise False.
    ''' </summary>
    Public Function oR1(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc

        Dim tRes As Object
        Dim IDX As Integer

        Dim rIdx As Integer
        Dim cRes1 As Object

        rIdx = UBound(args)

        tRes = False
        For IDX = 0 To rIdx - 1
            cRes1 = args(IDX)
            ClassifyLiteral(cRes1)
            cRes1 = GetBoolVal(cRes1)
            If (cRes1 = True) Then
                oR1 = True
                Exit Function
            End If
        Next

        oR1 = tRes
        Exit Function

ErrFunc:
        oR1 = False
    End Function
    ''' <summary>
    ''' Numeric input is returned as it is, text that IsDate accepts becomes a serial through
    ''' ToSerialDate, and anything else gives an empty string.
    ''' </summary>
    Public Function Value(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc
        Dim tx As Object

        If IsArray(args) = False Then
            tx = args
        Else
            ' args(0) is read only when there are at least two elements. With a single element or
            ' none, tx is empty and so is the result.
            If (UBound(args) > 0) Then
                tx = args(0)
            Else
                tx = ""
            End If
        End If

        ClassifyLiteral(tx)
        If tx = "" Then
            Value = ""
        Else
            If IsNumeric(tx) Then
                Value = tx
            ElseIf IsDate(tx) Then
                Value = ToSerialDate(tx)
            Else
                Value = ""
            End If
        End If

        Exit Function

ErrFunc:

        Value = ""

    End Function
    Public Function TimeValue(ByVal ParamArray args() As Object) As Object
        On Error GoTo ErrFunc
        Dim tx As Object

        If IsArray(args) = False Then
            tx = args
        Else
            If (UBound(args) > 0) Then
                tx = args(0)
            Else
                tx = ""
            End If
        End If

        ClassifyLiteral(tx)
        If tx = "" Then
            TimeValue = ""
        Else
            If IsDate(tx) Then
                Dim X1 As Integer, X2 As Integer
                ' Any date text without "PM" is replaced by "12:00", so only PM times keep their
                ' own value.
                If InStr(tx, "PM") <= 0 Then '12:00 PM 오후 12시
                    tx = "12:00"
                Else
                    tx = Trim(tx)
                    ' When the first space comes before the first colon, the text up to that space
                    ' is dropped: "x 3:15 PM" becomes "3:15 PM". Without a space X1 is 0, and Mid
                    ' from position 1 keeps the whole text.
                    X1 = InStr(tx, " ")
                    X2 = InStr(tx, ":")
                    If (X1 < X2) Then
                        tx = Mid(tx, X1 + 1)
                    End If
                End If
                TimeValue = ToSerialDate(tx)
            Else
                TimeValue = "0:00"
            End If
        End If
        Exit Function

ErrFunc:
        TimeValue = "0:00"

    End Function

End Class
