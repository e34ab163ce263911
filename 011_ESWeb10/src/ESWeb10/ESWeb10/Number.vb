Imports System.Text.RegularExpressions

Namespace ESWeb10.ESWeb10
Public Class Number
    Public Shared Function numberFormat(ByVal m_V As String, ByVal sNfl As String)
        ' numberFormat(15.4649, "#.00") => "15.46"
        If Not IsNumeric(m_V) Then
            Return m_V
        End If
        Dim ary() As String
        ' A single trailing semicolon after non-empty text is dropped.
        Dim M As Match = Regex.Match(sNfl, "^([^;]+);$")
        If M.Success Then
            sNfl = M.Groups(1).ToString
        End If
        ' Drops "_" with the character after it, every "*" and bracketed colours or conditions such
        ' as [Red], so none shows in the output.
        sNfl = Regex.Replace(sNfl, "(_.?)|(\[[^\]]*\])|(\**)", "") ' Remove format padding
        sNfl = Regex.Replace(sNfl, "^\s+|\s+$", "") ' Trim
        ary = sNfl.Split(";")
        If ary.Length = 1 Then
            Return createTerminalFormat(m_V, sNfl) ' Plain
        ElseIf ary.Length = 2 Then
            If m_V < 0 Then
                Return numberFormat(CStr(-CDbl(m_V)), ary(1)) ' Negative format for the value's magnitude
            End If
            Return numberFormat(m_V, ary(0)) ' Positive or zero format for positive value
        ElseIf ary.Length >= 3 Then
            ' A fourth section, for text, is not used for numbers.
            If m_V < 0 Then
                Return numberFormat(CStr(-CDbl(m_V)), ary(1)) ' Negative format for the value's magnitude
            ElseIf m_V = 0 Then
                Return numberFormat(m_V, ary(2)) ' Zero format for zero value
            End If
            Return numberFormat(m_V, ary(0)) ' Positive for positive value
        End If
        ' No case matched
    End Function

    Private Shared Function createTerminalFormat(ByVal m_V As String, ByVal format As String) As String
        ' Return an empty string if no number-like formats are found (to acknowledge testing of just text)
        If format.Length > 0 And Not Regex.IsMatch(format, "[0#?]") Then
            Return ""
        End If
        Dim whole As String
        Dim frac As String
        Dim M As Match
        Dim sep As Boolean = False


        Dim sciVal As New sci

        Dim val As String = m_V
        Dim lnum As Integer = 0
        Dim rnum As Integer = 0
        Dim scinum As Integer = 0
        Dim showsign As Boolean = False
        Dim ldigits As String
        Dim rdigits As String
        Dim i As Integer
        Dim ary() As String
        Dim scibase As String

        scibase = ""

        whole = format
        frac = ""
        lnum = 0
        rnum = 0
        scinum = 0
        showsign = False
        scibase = ""

        ''''''''''''
        ' Looks for scientific formatting
        M = Regex.Match(format, "\..*(e|E)([+-]?)(0+)")
        If M.Success Then
            scibase = M.Groups(1).ToString
            showsign = M.Groups(2).ToString = "+"
            scinum = M.Groups(3).Length
            format = Regex.Replace(format, "(e|E)([+-]?)(0+)", "")
        End If

        ''''''''''''
        ' Separates whole and fractional portions of the format string
        M = Regex.Match(format, "^([^.]*)\.(.*)$")
        If M.Success Then
            whole = Regex.Replace(M.Groups(1).ToString, "\.", "")
            frac = Regex.Replace(M.Groups(2).ToString, "\.", "")
        End If

        ''''''''''''
        ' Compensates for percentages
        If format.IndexOf("%") >= 0 Then
            val = val * 100
        End If

        ''''''''''''
        ' Looks for separators
        M = Regex.Match(whole, "(,+)(?:$|[^0#?,])")
        If M.Success Then
            val = val / Math.Pow(1000, M.Groups(1).Length)
        End If

        ' A comma between two digit placeholders turns on grouping instead.
        If Regex.IsMatch(whole, "[0#?],[0#?]") Then
            sep = True
        End If

        If M.Success Or sep Then
            whole = Regex.Replace(whole, ",", "")
        End If

        ''''''''''''
        ' Checks first digits and fraction digits
        M = Regex.Match(whole, "0[0#?]*")
        If M.Success Then
            lnum = M.Groups(0).Length
        End If

        M = Regex.Match(frac, "[0#?]*")
        If M.Success Then
            rnum = M.Groups(0).Length
        End If

        ''''''''''''
        ' Processes scientific formats
        If scinum > 0 Then
            sciVal = toScientific(val, lnum, rnum, scinum, showsign)
            ReDim ary(1)
            ary(0) = sciVal.l
            ary(1) = sciVal.r
        Else
            ' Rounds and changes sign if necessary
            ary = Math.Round(CDbl(val), rnum).ToString("F" & rnum).Split(".")
            ' The minus is taken off before padding and put back after it, so -5 with three zeros
            ' becomes "-005".
            ary(0) = IIf(val < 0, "-", "") & _
                     IIf(val < 0, ary(0).Substring(1), ary(0)).PadLeft(lnum, "0")
        End If

        'Puts the numbers into the fmt string
        If sep Then
            ary(0) = addSeparators(ary(0))
        End If

        ' REVERSE CALL! Integer digit injection starts from the back of the string

        ary(0) = StrReverse(injectIntoFormat(StrReverse(ary(0)), StrReverse(whole), True))
        If rnum > 0 Then
            ary(1) = injectIntoFormat(ary(1), frac, False)
        End If
        If scinum > 0 Then
            ' The exponent goes right after the fraction digits, giving something like "1.23E+04".
            ary(1) = Regex.Replace(ary(1), "(\d{" & rnum & "})", "$1" & scibase & sciVal.s)
        End If

        Return Join(ary, ".")

    End Function

    Private Shared Function injectIntoFormat(ByVal val As String, ByVal format As String, ByVal stuffExtras As Boolean) 'val = string value; format = a string that looks like "#.000"

        Dim fChar As Integer = 0 ' idx for format
        Dim vChar As Integer = 0 ' idx for value

        Dim rv As String = ""
        Dim isNeg As Boolean = val.Length > 0 AndAlso val(val.Length - 1) = "-" ' Checks for "-" at the end

        ' Strips the dash at the end
        If isNeg Then
            val = val.Substring(0, val.Length - 1)
        End If

        ' Stops once the rest of the format holds no placeholder; the leftover literals are added
        ' below.
        Do While fChar < format.Length And vChar < val.Length And Regex.IsMatch(format.Substring(fChar), "[0#?]")
            If Regex.IsMatch(format(fChar), "[0#?]") Then ' The current formatting char is 0 # or ?
                ' Inserting chars from val to rv
                If val(vChar) <> "-" Then ' Weed out neg sign possibility
                    rv = rv & val(vChar)
                Else
                    rv = rv & "0"
                End If
                vChar += 1
            Else
                rv = rv & format(fChar)
            End If
            fChar += 1
        Loop

        If isNeg And vChar = val.Length Then
            rv = rv & "-"
        End If

        ' Add extra digits in val (if any)
        If vChar < val.Length Then
            If stuffExtras Then
                rv = rv & val.Substring(vChar)
            End If
            If isNeg Then
                rv = rv & "-"
            End If
        End If

        ' Adds the remaining constant characters from format
        If fChar < format.Length Then
            rv = rv & format.Substring(fChar)
        End If

        ' Unfilled # disappears, ? becomes a space and double quotes are removed.
        Return Regex.Replace(Regex.Replace(Regex.Replace(rv, "#", ""), """", ""), "\?", " ")
    End Function

    Private Shared Function addSeparators(ByVal val As String) As String
        val = StrReverse(val)
        val = Regex.Replace(val, "(\d{3})", "$1" & ",")
        val = StrReverse(val)
        ' Removes the comma left in front when the digit count is a multiple of three, as in
        ' ",123,456".
        val = Regex.Replace(val, "^(-)?,", "$1")
        Return val
    End Function

    Public Structure sci
        Dim l As String
        Dim r As String
        Dim s As String
    End Structure

    Private Shared Function toScientific(ByVal val, ByVal ldigits, ByVal rdigits, ByVal scidigits, ByVal showsign) As sci
        Dim tv As String
        Dim mynum As String
        Dim exp As Integer
        Dim rv As sci = New sci
        rv.l = ""
        rv.r = ""
        rv.s = ""
        Dim sign As String = ""

        If CDbl(val) = 0 Then
            rv.l = "".PadLeft(ldigits, "0")
            rv.r = "".PadLeft(rdigits, "0")
            rv.s = IIf(showsign, "+", "") & "".PadLeft(scidigits, "0")
            Return rv
        End If

        ' Worked example: 12345 with one left and two right digits gives "12345." after zeros are
        ' trimmed.
        tv = Math.Abs(CDbl(val)).ToString("F" & (ldigits + rdigits + 1)).trim("0")

        ' Keeps ldigits+rdigits significant digits, rounded: "123.45" gives "123".
        mynum = Math.Round(CDbl(Regex.Replace(tv.Replace(".", ""), "(\d{" & ldigits + rdigits & "})(.*)", "$1.$2"))).ToString("F0")

        Dim carry As Integer = IIf(mynum.Length > ldigits + rdigits, 1, 0)
        If mynum.Length >= ldigits Then
            mynum = mynum.Substring(0, ldigits) & "." & mynum.Substring(ldigits)
        Else
            mynum = mynum & "."
        End If

        ' For 12345: 5 - 0 - 1 = 4. For 0.0123: 0 - 2 - 1 = -3, and the step below makes it -2.
        exp = tv.IndexOf(".") - tv.IndexOfAny("123456789".ToCharArray) - (mynum.IndexOf("."))
        If exp < 0 Then
            exp += 1
        End If
        exp += carry
        rv.l = IIf(val < 0, "-", "") + mynum.Substring(0, mynum.IndexOf(".")).PadLeft(ldigits, "0")
        rv.r = mynum.Substring(mynum.IndexOf(".") + 1)
        If exp < 0 Then
            sign = "-"
        ElseIf showsign Then
            sign = "+"
        End If
        ' The exponent is zero-padded to the width taken from the format.
        rv.s = sign & Math.Abs(exp).ToString("F0").PadLeft(scidigits, "0")
        Return rv
    End Function
End Class

Public Class AppSettings
    Public Shared Function SupportLoginWithFp() As Boolean
        ' A missing setting or "0" means off. Any other value means on.
        Return WebPubFunc.GetSettings("SupportLoginWithFp", "0") <> "0"
    End Function
End Class
End Namespace
