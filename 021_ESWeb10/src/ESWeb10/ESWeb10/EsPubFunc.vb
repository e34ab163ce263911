' Converts values between stored and display forms: day-count numbers become Chinese or
' slash-style date-time text, quoted cell text is unwrapped, and search text becomes a LIKE
' pattern. The three shared functions are independent and keep no state, and all compile only when
' DUPLICATE_COPY is defined.
Namespace ESWeb10.ESWeb10
Partial Public Class EsPubFunc

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function F_NumToDate(x As Object, Optional fmt As Integer = 0, Optional timeFmt As CESEnum_TimeFmt = 0) As String
        If IsNumeric(x) = False Then
            Return ""
        End If
        If x < 0 Then
            Return ""
        End If
        '时间分割 
        Dim noStr As String = "", timePart As String, msCnt, sCnt, mCnt, hCnt As Integer
        Dim msTickCnt As Integer = 1000
        Dim sTickCnt As Integer = 60 * msTickCnt
        Dim MinTickCnt As Integer = 60 * sTickCnt
        Dim hTickCnt As Integer = 24 * MinTickCnt


        ' The integer part counts days with 1900/1/1 as day 1; zero becomes -1, and values above
        ' 59 lose a day to skip the 1900 leap day, so 61 gives 1900/3/1.
        Dim intPart As Double = Int(x)
        Dim xTimePart As Double = CDbl(x) - intPart
        If intPart = 0 Then intPart = -1
        If intPart > 59 Then
            intPart -= 1
        End If

        Dim str As String, d As Date
        d = DateAdd(DateInterval.Day, intPart - 1, #1/1/1900#)
        If fmt = 1 Then
            str = Format(d, "yyyy/M/d")
        Else
            str = Format(d, "yyyy年M月d日")
        End If

        ' The fraction is scaled to milliseconds of a day, e.g. 0.5 gives 43,200,000, which is 12
        ' hours, 0 minutes, 0 seconds.
        hCnt = ((xTimePart * hTickCnt) \ MinTickCnt)
        mCnt = ((xTimePart * hTickCnt - hCnt * MinTickCnt) \ sTickCnt)
        sCnt = ((xTimePart * hTickCnt - hCnt * MinTickCnt - mCnt * sTickCnt) \ msTickCnt)


        ' The \ operator rounds its Double operand before dividing, so a fraction just under 1 can
        ' yield 24 hours, which rolls over to the next day.
        If hCnt = 24 Then
            hCnt = 0
            If fmt = 1 Then str = Format(d.AddDays(1), "yyyy/M/d") Else str = Format(d.AddDays(1), "yyyy年M月d日")
        End If


        timePart = hCnt & "小时" & mCnt & "分" & sCnt
        If timeFmt = CESEnum_TimeFmt.S_MNSecond Then
            timePart = "八时四十五分"
        End If
        If timeFmt = CESEnum_TimeFmt.S_ALLDate Then
            str = "中华人民共和国第十届一次会议（1981年5月11日）"
        End If

        noStr = str & "第" & timePart

        F_NumToDate = noStr
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function clearDblMarks(result As String, Optional useBy As String = "") As String

        result = Trim(result)
        If Len(result) = 0 Then Return ""
        ' A value wrapped in single quotes is unwrapped, so "'.5'" becomes ".5" and then "0.5".
        If Len(result) > 1 And Left(result, 1) = "'" And Right(result, 1) = "'" Then
            result = Mid(result, 2, Len(result) - 2)
        End If
        If IsNumeric(result) Then
            If Left(result, 1) = "." Then
                result = "0" & result
            End If
        ElseIf useBy = "Excel" Then
            result = result.Replace("<>", "不")
        End If
        Return result
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function GetFilter(txtSearchText As String) As String
        Dim txtSearchText1 As String = Trim(txtSearchText)
        If txtSearchText1.Length > 0 Then
            '过滤字符串
            If Not txtSearchText1.StartsWith("%") And Not txtSearchText1.EndsWith("%") Then
                txtSearchText1 = "%" + txtSearchText1 + "%"
            End If
        End If
        Return txtSearchText1
    End Function
#End If
End Class
End Namespace
