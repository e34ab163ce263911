' Implements spreadsheet-style worksheet functions, each taking its arguments as an Object
' ParamArray and returning an Object. Each function checks the argument count through UBound, then
' normalizes argument text with ClassifyLiteral, IsNumeric and IsDate before computing with VB
' runtime string, math and date routines. COUNTIF also builds comparison expressions and hands
' them to a Calculator for evaluation. Most functions route failures to their own On Error
' handler, which returns a fixed fallback such as 0, "" or False in place of raising. Many of them
' read arguments only up to one below UBound, so the final array element is not read.
Partial Public Class FSet
#Region "Statistical"
    ''' <summary>
    ''' The criteria is the second-to-last argument and the values to test are every argument before
    ''' it. For criteria "a*", value "apple" counts by Like matching. For "&gt;=5", value "7" is
    ''' evaluated as the expression "7&gt;=5". Criteria "=&lt;=3" has its "=" removed and counts
    ''' only values equal to the text "&lt;=3".
    ''' </summary>
    Public Function COUNTIF(ByVal ParamArray args() As Object) As Object
        Dim dblCount As Double
        Dim CalTemp As Calculator
        Dim wVarCriteria As String
        Dim wVarResult As String
        Dim JuXingPiPei As Boolean
        Dim inverse As Boolean
        Dim CalB As String
        Dim lstart, j As Integer

        ' The Calculator is created before the error handler is set, and CleanUp releases it on
        ' both the normal and error paths.
        CalTemp = New Calculator

2:      On Error GoTo ErrorHandler
        If Not IsArray(args) Then
            Return 0
        End If
        ' lstart must be at least 1, meaning two or more elements, so that a criteria argument and
        ' the element after it both exist.
        lstart = UBound(args)
        If lstart < 1 Then
            Return 0
        End If
        dblCount = 0
        wVarCriteria = args(lstart - 1)
25:     JuXingPiPei = False
        ' Only the two-character operators "<>", ">=" and "<=" switch off pattern matching. A bare
        ' ">5" or "=x" is therefore matched with Like as literal pattern text.
        If Not (InStr(wVarCriteria, "<>") > 0 Or InStr(wVarCriteria, ">=") > 0 Or InStr(wVarCriteria, "<=") > 0) Then
29:         JuXingPiPei = True
        ElseIf Strings.Left(wVarCriteria, 1) = "=" Then
            ' This branch is reached only when an operator is present, so the exact-match mode
            ' applies to criteria that begin with "=" and also contain one of the operators above.
            wVarCriteria = Strings.Mid(wVarCriteria, 2)
31:         inverse = True
        End If

        For j = 0 To lstart - 2
            CalB = ""
35:         CalB = args(j)
            ' From here on, a failing comparison or calculation just skips that statement and the
            ' loop continues. Errors raised after this point no longer reach ErrorHandler.
            On Error Resume Next
            ' Empty values are never counted, whatever the criteria.
            If CalB <> "" Then
                If inverse Then
                    If CalB = wVarCriteria Then
                        dblCount = dblCount + 1
                    End If
                Else
                    If JuXingPiPei Then
                        If CalB Like wVarCriteria Then dblCount = dblCount + 1
                    Else
                        ' The value text is placed directly in front of the criteria to form one
                        ' expression. A result counts only when its text, compared
                        ' case-insensitively, is "TRUE".
                        wVarResult = CalTemp.Calculate(CalB & wVarCriteria, 4, False)
                        If UCase(wVarResult) = "TRUE" Then dblCount = dblCount + 1
                    End If
                End If
            End If
        Next
79:     If Not IsNumeric(dblCount) Then
            dblCount = 0
        End If

        COUNTIF = dblCount
CleanUp:
        CalTemp = Nothing
        Exit Function
ErrorHandler:
        COUNTIF = 0
        Resume CleanUp
    End Function

    ''' <summary>
    ''' The first numeric argument seeds the running maximum, and tl records that seeding has
    ''' happened. Without it, all-negative inputs would be compared against the default 0: "-4","-2"
    ''' correctly gives -2. If no argument is numeric, the result stays 0.
    ''' </summary>
    Public Function MAX(ByVal ParamArray args() As Object) As Object
        Dim strTemp As String
        Dim i As Integer
        Dim tl As Boolean
        Dim dblTemp As Double
        Dim lstart As Integer

3:      On Error GoTo ErrorHandler

17:     tl = False
18:     lstart = UBound(args)
19:     For i = 0 To lstart - 1
23:         strTemp = args(i)
            ' When ClassifyLiteral does not return 1, strTemp is reset to the raw argument.
            If ClassifyLiteral(strTemp) <> 1 Then strTemp = args(i)
            ' A date that is not already numeric is replaced by its OLE Automation serial number,
            ' so dates compete with plain numbers on one scale.
            If Not IsNumeric(strTemp) And IsDate(strTemp) Then
31:             strTemp = DateAndTime.DateValue(strTemp).ToOADate()
            End If

43:         If IsNumeric(strTemp) Then
47:             If tl = False Then
49:                 dblTemp = strTemp
51:                 tl = True
                Else
53:                 If dblTemp < strTemp Then
55:                     dblTemp = strTemp
                    End If
                End If
            End If
        Next

65:     If Not IsNumeric(dblTemp) Then
            dblTemp = 0
        End If

67:     Return dblTemp

' The Return just above keeps the normal path from falling into this handler.
ErrorHandler:
        Return 0
    End Function

    ''' <summary>
    ''' Like MAX, except that trimmed "TRUE"/"FALSE" text, in any case, counts as 1/0. For example,
    ''' "true","-3" gives 1. Numeric text is used unchanged.
    ''' </summary>
    Public Function MAXA(ByVal ParamArray args() As Object) As Object
        Dim strTemp As String
        Dim i As Integer
        Dim tl As Boolean
        Dim dblTemp As Double
        Dim lstart As Integer

3:      On Error GoTo ErrorHandler

17:     tl = False
18:     lstart = UBound(args)
19:     For i = 0 To lstart - 1
23:         strTemp = args(i)
            ' Numeric text needs no conversion, so this branch is intentionally empty.
            If IsNumeric(strTemp) Then
            ElseIf IsDate(strTemp) Then
                strTemp = DateAndTime.DateValue(strTemp).ToOADate()
            ElseIf Strings.Trim(UCase(strTemp)) = "TRUE" Then
                strTemp = 1
            ElseIf Strings.Trim(UCase(strTemp)) = "FALSE" Then
                strTemp = 0
            Else
                ' Only text that is not a number, date or boolean is passed through
                ' ClassifyLiteral.
                If ClassifyLiteral(strTemp) <> 1 Then strTemp = args(i)
            End If

45:         If IsNumeric(strTemp) Then
49:             If tl = False Then
51:                 dblTemp = strTemp
53:                 tl = True
                Else
55:                 If dblTemp < strTemp Then
57:                     dblTemp = strTemp
                    End If
                End If
            End If
        Next

67:     If Not IsNumeric(dblTemp) Then
            dblTemp = 0
        End If

69:     Return dblTemp
ErrorHandler:
        Return 0
    End Function

    ''' <summary>
    ''' Mirror of MAX with the comparison reversed. The first numeric or date argument seeds the
    ''' minimum, and later values replace it only when they are smaller. For example, "5","x","2"
    ''' gives 2.
    ''' </summary>
    Public Function MIN(ByVal ParamArray args() As Object) As Object
        Dim strTemp As String
        Dim i As Integer
        Dim tl As Boolean
        Dim dblTemp As Double
        Dim lstart As Integer

3:      On Error GoTo ErrorHandler

17:     tl = False
18:     lstart = UBound(args)
19:     For i = 0 To lstart - 1
23:         strTemp = args(i)
            If ClassifyLiteral(strTemp) <> 1 Then strTemp = args(i)
            If Not IsNumeric(strTemp) And IsDate(strTemp) Then
31:             strTemp = DateAndTime.DateValue(strTemp).ToOADate()
            End If

41:         If IsNumeric(strTemp) Then
45:             If tl = False Then
47:                 dblTemp = strTemp
49:                 tl = True
                Else
51:                 If dblTemp > strTemp Then
53:                     dblTemp = strTemp
                    End If
                End If
            End If
        Next

61:     If Not IsNumeric(dblTemp) Then
            dblTemp = 0
        End If

63:     Return dblTemp
ErrorHandler:
        Return 0
    End Function

    ''' <summary>
    ''' Mirror of MAXA for the minimum: booleans become 1/0 and dates become serial numbers. For
    ''' example, "false","3" gives 0.
    ''' </summary>
    Public Function MINA(ByVal ParamArray args() As Object) As Object
        Dim strTemp As String
        Dim i As Integer
        Dim tl As Boolean
        Dim dblTemp As Double
        Dim lstart As Integer

3:      On Error GoTo ErrorHandler

17:     tl = False
18:     lstart = UBound(args)
19:     For i = 0 To lstart - 1
23:         strTemp = args(i)
            If IsNumeric(strTemp) Then
            ElseIf IsDate(strTemp) Then
                strTemp = DateAndTime.DateValue(strTemp).ToOADate()
            ElseIf Strings.Trim(UCase(strTemp)) = "TRUE" Then
                strTemp = 1
            ElseIf Strings.Trim(UCase(strTemp)) = "FALSE" Then
                strTemp = 0
            Else
                If ClassifyLiteral(strTemp) <> 1 Then strTemp = args(i)
            End If

44:         If IsNumeric(strTemp) Then
48:             If tl = False Then
50:                 dblTemp = strTemp
52:                 tl = True
                Else
54:                 If dblTemp > strTemp Then
56:                     dblTemp = strTemp
                    End If
                End If
            End If
        Next

64:     If Not IsNumeric(dblTemp) Then
            dblTemp = 0
        End If

66:     Return dblTemp
ErrorHandler:
        Return 0
    End Function
#End Region

#Region "数学与三角函数"
    ''' <summary>
    ''' 向上舍入
    ''' </summary>
    Public Function CEILING(ByVal ParamArray args() As Object) As Object
        ' lValue is a Long, so a quotient outside the Long range raises an error and the function
        ' returns "".
        Dim lValue As Long
        Dim dblTemp As String
        Dim dblS, dblSig As String

1:      On Error GoTo ErrorHandler
3:      If Not IsArray(args) Then Return ""

5:      If UBound(args) <> 2 Then Return ""
7:      dblS = args(0)

        ' Each argument must be numeric, or be text for which ClassifyLiteral returns 1, otherwise
        ' the result is "".
        If Not IsNumeric(dblS) Then
            If ClassifyLiteral(dblS) <> 1 Then Return ""
        End If
38:     dblSig = args(1)
        If Not IsNumeric(dblSig) Then
            If ClassifyLiteral(dblSig) <> 1 Then Return ""
        End If

        ' A zero or an opposite sign in either argument yields "". Because this excludes both, the
        ' division below cannot be by zero.
        If CDbl(dblS) * CDbl(dblSig) <= 0 Then Return ""
76:     lValue = Conversion.Int(CDbl(dblS) / CDbl(dblSig))
77:     lValue = lValue + IIf(CDbl(dblS) = CDbl(lValue * CDbl(dblSig)), 0, 1)
78:     dblTemp = CDbl(lValue * CDbl(dblSig))
        ' The result is rounded up to a multiple of significance, away from zero. For 7 and 2:
        ' Int(3.5)=3, and 3*2=6 is not 7, so lValue becomes 4 and the result is 8. For 6 and 2 it
        ' stays 6. For -7 and -2 it gives -8. A leading "0" is added to text starting with ".".
        If dblTemp <> "" Then
80:         If Strings.Left(dblTemp, 1) = "." Then dblTemp = "0" & dblTemp
        End If
81:     Return dblTemp
ErrorHandler:
82:     Return ""
    End Function

    ''' <summary>
    ''' 向下舍入
    ''' </summary>
    Public Function FLOOR1(ByVal ParamArray args() As Object) As Object
        Dim lValue As Long
        Dim dblTemp As String
        Dim dblS, dblSig As String

1:      On Error GoTo ErrorHandler

4:      If Not IsArray(args) Then Return ""

6:      If UBound(args) <> 2 Then Return ""

8:      dblS = args(0)

10:     If IsDate(dblS) Then
            ' A date value is converted to its serial number so that it can be floored like a
            ' number.
            Dim vdate As Date
14:         vdate = CDate(dblS)
15:         dblS = vdate.ToOADate()
        End If

        If Not IsNumeric(dblS) Then
            If ClassifyLiteral(dblS) <> 1 Then Return ""
        End If
51:     dblSig = args(1)
        If Not IsNumeric(dblSig) Then
            If ClassifyLiteral(dblSig) <> 1 Then Return ""
        End If

        ' Same sign rule as CEILING. Truncating the quotient rounds toward zero: 7 and 2 give 6,
        ' and -7 and -2 give -6.
        If CDbl(dblS) * CDbl(dblSig) <= 0 Then Return ""
62:     lValue = Conversion.Int(CDbl(dblS) / CDbl(dblSig))
63:     dblTemp = CDbl(lValue * CDbl(dblSig))
        If dblTemp <> "" Then
65:         If Strings.Left(dblTemp, 1) = "." Then dblTemp = "0" & dblTemp
        End If
66:     Return dblTemp
ErrorHandler:
        Return ""
    End Function

#End Region

#Region "文本函数"
    ''' <summary>
    ''' Searches for the first argument inside the second, starting at an optional third argument.
    ''' For "lo" in "hello" the result is 4. A miss returns "", and too few arguments return 0.
    ''' </summary>
    Public Function Find(ByVal ParamArray args() As Object) As Object
        Dim lStart As Integer
        Dim wVarTemp As Object
        Dim str1, str2, str3 As String

3:      On Error GoTo ErrorHandler
        lStart = 1
13:     If Not IsArray(args) Then Return 0
15:     If UBound(args) < 2 Then Return 0
20:     If UBound(args) >= 3 Then
23:         str3 = args(2)
            ' A non-numeric start that ClassifyLiteral does not return 1 for falls back to 1.
            ' Starts of 1 or below leave lStart at 1, and CInt rounds a fractional start.
            If Not IsNumeric(str3) Then
27:             If ClassifyLiteral(str3) <> 1 Then str3 = 1
            End If

31:         If CDbl(str3) > 1 Then lStart = CInt(str3)
        End If
39:     str3 = args(0)
40:     ClassifyLiteral(str3)
41:     str1 = str3
43:     str3 = args(1)
44:     ClassifyLiteral(str3)
45:     str2 = str3

46:     wVarTemp = InStr(lStart, str2, str1)
        ' InStr gives a 1-based character position and 0 when the text is not found, including
        ' when the start lies past the end of the text.
        If wVarTemp = 0 Then
64:         Return ""
        Else
66:         Return wVarTemp
        End If

ErrorHandler:
        Return 0
    End Function

    ''' <summary>
    ''' Same argument handling as Find, but the InStr result is returned directly, so a miss yields
    ''' 0 rather than "".
    ''' </summary>
    Public Function FindB(ByVal ParamArray args() As Object) As Object
        Dim lStart As Integer
        Dim str1, str2, str3 As String

3:      On Error GoTo ErrorHandler
        lStart = 1
13:     If Not IsArray(args) Then Return 0
15:     If UBound(args) < 2 Then Return 0
20:     If UBound(args) >= 3 Then
23:         str3 = args(2)
            If Not IsNumeric(str3) Then
27:             If ClassifyLiteral(str3) <> 1 Then str3 = 1
            End If

31:         If CDbl(str3) > 1 Then lStart = CInt(str3)
        End If
39:     str3 = args(0)
40:     ClassifyLiteral(str3)
41:     str1 = str3
43:     str3 = args(1)
44:     ClassifyLiteral(str3)
45:     str2 = str3

46:     Return InStr(lStart, str2, str1)

ErrorHandler:
        Return 0
    End Function

    ''' <summary>
    ''' CompareMethod.Binary compares character codes, so "A" and "a" differ and the comparison is
    ''' case-sensitive.
    ''' </summary>
    Public Function EXACT(ByVal ParamArray args() As Object) As Object
        Dim str1, str2, str3 As String

2:      On Error GoTo ErrorHandler
12:     If Not IsArray(args) Then Return False
14:     If UBound(args) < 2 Then Return False
19:     str3 = args(0)
20:     ClassifyLiteral(str3)
21:     str1 = str3
23:     str3 = args(1)
24:     ClassifyLiteral(str3)
25:     str2 = str3

26:     Return StrComp(str1, str2, CompareMethod.Binary) = 0
ErrorHandler:
        Return False
    End Function
#End Region

#Region "外部函数"

    ''' <summary>
    ''' With no arguments, indexing args(0) fails and the function ends returning Nothing. VB string
    ''' equality treats Nothing as "", so a Nothing argument also counts as blank.
    ''' </summary>
    Public Function ISBLANK(ByVal ParamArray args() As Object) As Object
4:      On Error GoTo ErrorHandler

        Dim str As String
7:      str = args(0)
        If str = "" Then Return True
        Return False
ErrorHandler:
    End Function

    ''' <summary>
    ''' Counts the weekdays from args(0) to args(1), inclusive. The arguments between them and the
    ''' last element are holidays. A Monday-to-Friday span gives 5, or 4 with a holiday on its
    ''' Wednesday. Reversed dates give the negated count.
    ''' </summary>
    Public Function NETWORKDAYS(ByVal ParamArray args() As Object) As Object
        Dim EndDate As Date
        Dim ChangeDay, StartD As Date
        Dim workdays As Integer
        Dim u2 As Boolean
        Dim tList As String
        Dim k As Integer
2:      On Error GoTo ErrorHandler

        Dim iUB As Integer

4:      tList = ""
6:      iUB = UBound(args)
        If iUB < 2 Then Return ""

10:     If Not IsDate(args(0)) Then Return ""
19:     StartD = CDate(args(0))
20:     ChangeDay = CDate(args(0))

        ' Equal start and end dates return 0 before any weekday check.
        If Not IsDate(args(1)) Then Return ""
23:     EndDate = CDate(args(1))

29:     If StartD = EndDate Then Return 0
34:     If StartD > EndDate Then
36:         u2 = True
38:         StartD = EndDate
40:         EndDate = ChangeDay
            ' After the swap, ChangeDay always holds the earlier date. It is kept because the loop
            ' below advances StartD past EndDate, and the holiday range check still needs the
            ' first date.
            ChangeDay = StartD
        End If

44:     workdays = DateDiff("D", StartD, EndDate) + 1

47:     Do Until StartD > EndDate
48:         If DateAndTime.Weekday(StartD) = vbSunday Or DateAndTime.Weekday(StartD) = vbSaturday Then
49:             workdays = workdays - 1
            End If
51:         StartD = DateAdd("D", 1, StartD)
        Loop

55:     If iUB > 2 Then
56:         For k = 2 To iUB - 1
57:             If args(k) = "" Then Continue For
61:             If Not IsDate(args(k)) Then Return ""

66:             If InStr(tList & ",", "," & CStr(args(k)) & ",") = 0 Then
69:                 tList = tList & "," & CStr(args(k))
                    ' Holidays are de-duplicated by their text through the comma-delimited tList.
                    ' Only those inside the range that fall on a weekday reduce the count, so a
                    ' holiday on a weekend is never subtracted twice.
                    Dim ChangeA As Date
72:                 ChangeA = args(k)
74:                 If ChangeA >= ChangeDay And ChangeA <= EndDate And DateAndTime.Weekday(ChangeA) <> vbSunday And DateAndTime.Weekday(ChangeA) <> vbSaturday Then
75:                     workdays = workdays - 1
                    End If
                End If
            Next
        End If

82:     If u2 Then
83:         Return workdays * -1
        Else
84:         Return workdays
        End If
ErrorHandler:
        Return ""
    End Function

    ''' <summary>
    ''' Randomize reseeds from the system timer on each call, and Rnd then returns a Single that is
    ''' at least 0 and below 1.
    ''' </summary>
    Public Function RAND(ByVal ParamArray args() As Object) As Object
1:      On Error GoTo ErrorHandler
3:      Randomize()
4:      Return Rnd()
ErrorHandler:
    End Function
#End Region

#Region "合并计算"
    ''' <summary>
    ''' Every argument, including the last, is joined with no separator.
    ''' </summary>
    Public Function CONCATENATE(ByVal ParamArray args() As Object) As Object
        Dim iUB As Integer
        Dim tResults As String = ""

1:      On Error GoTo ErrorHandler
3:      If Not IsArray(args) Then Return tResults
5:      iUB = UBound(args)
6:      tResults = Join(args, "")
7:      Return tResults
ErrorHandler:
        Return ""
    End Function

    ''' <summary>
    ''' The first argument is the text and the second is the repeat count. Int floors the count, so
    ''' "ab" with "2.7" gives "abab". A zero, negative or non-numeric count gives "".
    ''' </summary>
    Public Function REPT(ByVal ParamArray args() As Object) As Object
        Dim sTemp, sTemp2 As String
        Dim lRept As Integer
        Dim i As Integer

1:      On Error GoTo ErrorHandler

5:      If Not IsArray(args) Then Return ""

11:     If UBound(args) < 2 Then Return ""

18:     sTemp2 = args(0)
19:     ClassifyLiteral(sTemp2)

20:     sTemp = args(1)
21:     ClassifyLiteral(sTemp)

22:     If Not IsNumeric(sTemp) Then
23:         lRept = 0
        Else
25:         lRept = CInt(Conversion.Int(sTemp))
        End If

        ' The function's own name serves as the accumulator for the repeated text.
        REPT = ""
        For i = 0 To lRept - 1
31:         REPT = REPT & sTemp2
        Next

34:     Return REPT

ErrorHandler:
        Return ""
    End Function
#End Region

End Class
