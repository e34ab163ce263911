' Spells a money amount out in words taken from the indexed wwwpara text list, then upper-cases
' the result. ESF_mnyToUSCap checks and parses the first argument. It splits the integer part into
' five three-digit groups and the fraction into its digits. It calls NumToWord for each value from
' 1 to 99 that it needs to name. NumToWord looks each value up in a 100-slot table filled from
' wwwpara, so all of the wording comes from that list. The kanji converter sits inside an #If
' False block and is not compiled.
Option Strict Off
Option Explicit On

Partial Public Class FSet
	
	' 金額を大写しに変換
#If False Then ' one copy is built: the fuller one in 062_ESCal3/src/FSet.vb
	Function ESF_mnyToCap(ParamArray args() As Object) As String
		Dim wkval, wkstr, wstr1(), wstr10(), ret, wdec As String
		Dim rsw, nsw As Boolean
		Dim ms, ls, bds, Len1 As Integer
		Dim hcno As Double
		Dim bf1, dd, d1 As Integer
		Dim d9 As Double
		Dim i, i1, j1 As Integer
		Dim wtel As String

		wkval = ""
        wkval = CStr(args(0))

        If IsNumeric(wkval) = False Then
            If ClassifyLiteral(wkval) <> 1 Then
                Return ""
            End If
        End If

		d9 = CDbl(wkval)

		'漢字数値設定
		wstr1 = New String() {"", "壱", "弐", "参", "四", "伍", "六", "七", "八", "九"}
		'単位設定
		wstr10 = New String() {"", "拾", "百", "千", "万", "拾", "百", "千", "億", "拾", "百", "千", "万"}

		wdec = ""
		Try
			If d9 = 0 Then
				ret = wstr1(0) & wstr10(0) & wstr1(0) & "" & wstr1(0) & ""
				GoTo ESF_mnyToCap
			End If

            nsw = (d9 < 0)
            d9 = System.Math.Abs(System.Math.Round(d9, 2))
			hcno = Int(d9)
			bf1 = CInt((d9 - hcno) * 100)

			If hcno <> 0 Then
				wkstr = CStr(hcno)
				Len1 = Len(wkstr)
				If Len1 > 13 Then
					ret = ""
					GoTo ESF_mnyToCap
				End If
				Dim wwwid(3, 20) As String
				bds = -1

				'★assgin
				For ms = Len1 - 1 To 0 Step (-1)
					wtel = CStr(wkstr.Substring(ms, 1))


                    If wtel <> wwwpara(3) Then

                        bds += 1
                        wwwid(0, bds) = wtel '数値
                        wwwid(1, bds) = wstr1(CInt(wtel)) '漢字
                        wwwid(2, bds) = wstr10(bds) '単位

                    End If


				Next

				dd = bds
				wkstr = ""
				bds = -1
				For ms = dd To 0 Step (-1)
					'エレメントは順番に取り出し
					i1 = CInt(wwwid(0, ms)) 'エレメント数値を取出し
					If i1 = 0 Then

                        rsw = True

                        If (0 = bds Or 4 = bds Or 8 = bds) = False Then

                            '１ケタ目or５ケタ目or9ケタ目なら
                            If ms = 0 Or ms = 4 Or ms = 8 Then
                                wkstr = wkstr & wstr10(ms)
                                bds = ms
                            End If

                        End If


					Else

                        If rsw = True Then
                            wkstr = wkstr & wstr1(0) & wwwid(1, ms) & wwwid(2, ms)
                            rsw = False
						Else
                            wkstr = wkstr & wwwid(1, ms) & wwwid(2, ms)
						End If
						bds = ms
					End If

                Next ms


                If rsw = True And (0 = bds) = False Then
                    wkstr = wkstr & wstr10(0)
                End If

			End If

			'小数計算
			i1 = bf1
			If i1 = 0 Then
                If wkstr <> "" Then wdec = ""
			Else

				wdec = ""
				j1 = i1 Mod 10 : i1 \= 10
				If j1 = 0 Then
					wdec = ""
				Else
					wdec = wstr1(j1) & ""
				End If

				If i1 = 0 Then
                    If wkstr <> "" Then wdec = wstr1(0) & wdec
				Else
					wdec = wstr1(i1) & "" & wdec
				End If

			End If
			If wkstr = "" Then
				wkstr = wdec
			Else
				wkstr = wkstr & wdec
			End If
			If nsw And wkstr <> "" Then
				wkstr = wwwpara(4) & wkstr
			End If
			ret = wkstr


		Catch ee As Exception
			ret = ""
		End Try

ESF_mnyToCap:

		Return ret

	End Function
#End If

	' 金額を英語表記に変換
	Function ESF_mnyToUSCap(ParamArray args() As Object) As String

        Dim buffer() As String, bufferk() As String, buffer2, buffer3, rtnstring As String
        Dim dxx As Boolean

        Dim i As Integer


        Dim tw, wf As Double
		Dim wint As String
		Dim calc1 As String

        ' rtnstring stays empty unless some words are produced, so an input of zero (for example 0
        ' or 0.00) returns an empty string.
        rtnstring = ""
        buffer2 = CStr(args(0))


        '入力チェック
        If IsNumeric(buffer2) = False Then
            ' Non-numeric text is still accepted when ClassifyLiteral returns 1; any other result
            ' returns an empty string.
            Dim res As Integer = ClassifyLiteral(buffer2)
            If res <> 1 Then GoTo ESF_mnyToUSCap
        End If

        ' This conversion runs before the error handler is installed, so an exception from CDbl
        ' reaches the caller instead of returning an empty string.
        tw = CDbl(buffer2)
		wint = ""
		ReDim buffer(4)
		ReDim bufferk(4)
		buffer3 = ""
        ' From here on, any runtime error, such as a CInt overflow on a long fraction, jumps to
        ' the label and returns an empty string.
        On Error GoTo ESF_mnyToUSCap


        '入力チェック
        If tw > 922337203685477 Then GoTo ESF_mnyToUSCap
        dxx = (tw < 0)
        wf = System.Math.Abs(tw)
        ' The split is made on the text form of the absolute value: the integer digits go into
        ' calc1 and the fraction digits into wint. The fraction is not rounded, so wint can hold
        ' many digits.
        If InStr(CStr(wf), ".") = 0 Then
            calc1 = CStr(wf)
        Else
            calc1 = Left(CStr(wf), InStr(CStr(wf), ".") - 1)
            wint = Mid(CStr(wf), InStr(CStr(wf), ".") + 1)
        End If
        For i = 0 To 4
            ' The integer part is left-padded with zeros to 15 characters and cut into five
            ' groups, with buffer(0) the most significant. For example, 1234567 becomes
            ' "000000001234567", giving "000","000","001","234","567". More than 15 digits would
            ' make a negative pad count, which raises an error and returns an empty string.
            buffer(i) = Mid(New String("0"c, 15 - Len(calc1)) & calc1, i * 3 + 1, 3)
        Next i
        For i = 0 To 4
            ' In each group the hundreds digit is named first and followed by wwwpara(28). The
            ' last two digits are then named as one number from 1 to 99, joined by wwwpara(29)
            ' only when a hundreds word already exists.
            If CInt(Mid(buffer(i), 1, 1)) <> 0 Then
                bufferk(i) = NumToWord(CInt(Mid(buffer(i), 1, 1))) & wwwpara(28)
            End If
            If CInt(Mid(buffer(i), 2, 2)) <> 0 Then
                If bufferk(i) <> "" Then
                    bufferk(i) = bufferk(i) & wwwpara(29) & NumToWord(CInt(Mid(buffer(i), 2, 2)))
                Else
                    bufferk(i) = NumToWord(CInt(Mid(buffer(i), 2, 2)))
                End If
            End If
        Next
        ' Each group is added only if it is non-zero, wrapped in its own wwwpara separators from
        ' 30 to 37. The first group has only a trailing separator and the last group has only a
        ' leading one.
        If CInt(buffer(0)) <> 0 Then
            buffer3 = bufferk(0) & wwwpara(30)
        End If
        If CInt(buffer(1)) <> 0 Then
            buffer3 = buffer3 & wwwpara(31) & bufferk(1) & wwwpara(32)
        End If

        If CInt(buffer(2)) <> 0 Then
            buffer3 = buffer3 & wwwpara(33) & bufferk(2) & wwwpara(34)
        End If
        If CInt(buffer(3)) <> 0 Then
            buffer3 = buffer3 & wwwpara(35) & bufferk(3) & wwwpara(36)
        End If
        If CInt(buffer(4)) <> 0 Then
            buffer3 = buffer3 & wwwpara(37) & bufferk(4)
        End If
        '小数ポイント
        If wint <> "" Then
            ' A single fraction digit is padded on the right, so .5 is read as 50 and not as 5.
            If Len(wint) = 1 Then
                wint = wint & "0"
            End If
            If CInt(wint) <> 0 Then
                ' Two fraction digits are named as one number. With no integer words before them,
                ' wwwpara(20) follows them instead of wwwpara(27) going in front.
                If Len(wint) = 2 Then
                    If buffer3 <> "" Then
                        buffer3 = buffer3 & wwwpara(27) & NumToWord(CInt(wint))
                    Else
                        buffer3 = NumToWord(CInt(wint)) & wwwpara(20)
                    End If
                Else
                    ' Longer fractions are read digit by digit, each word preceded by wwwpara(0).
                    ' A 0 digit yields an empty word, because NumToWord only answers for values
                    ' from 1 to 99.
                    If buffer3 <> "" Then
                        buffer3 = buffer3 & wwwpara(26)
                    Else
                        buffer3 = wwwpara(1)
                    End If
                    For i = 1 To Len(wint)
                        buffer3 = buffer3 & wwwpara(0) & NumToWord(CInt(Mid(wint, i, 1)))
                    Next
                End If
            End If
        End If
        ' The sign prefix wwwpara(25) and the closing wwwpara(21) are added only when some words
        ' were produced, so a negative amount that rounds to no words still returns an empty
        ' string.
        buffer3 = Trim(buffer3)
        If buffer3 <> "" Then
            If dxx Then
                buffer3 = wwwpara(25) & buffer3
            End If
            rtnstring = UCase(buffer3 & wwwpara(21))
        End If

        Return rtnstring

' The validation failures and the error handler both land here.
ESF_mnyToUSCap:
        Return ""

    End Function


    ''' <summary>
    ''' Returns the wwwpara text stored for a value from 1 to 99. Any value outside that range,
    ''' including 0, returns an empty string.
    ''' </summary>
    Private Function NumToWord(ByVal num As Integer) As String

        ' The table is rebuilt from wwwpara on every call, so a change to wwwpara shows up in the
        ' next lookup.
        Dim ar(99) As String

        ar(0) = wwwpara(17)
        ar(1) = wwwpara(18)
        ar(2) = wwwpara(7)
        ar(3) = wwwpara(8)
        ar(4) = wwwpara(9)
        ar(5) = wwwpara(10)
        ar(6) = wwwpara(11)
        ar(7) = wwwpara(12)
        ar(8) = wwwpara(13)
        ar(9) = wwwpara(14)
        ar(10) = wwwpara(15)
        ar(11) = wwwpara(19)
        ' Slots set to an empty string make NumToWord return nothing for those values. Several
        ' decades reuse the same wwwpara entries for their first slots.
        ar(12) = ""
        ar(13) = ""
        ar(14) = ""
        ar(15) = wwwpara(17)
        ar(16) = wwwpara(7)
        ar(17) = wwwpara(9)
        ar(18) = wwwpara(10)
        ar(19) = wwwpara(11)
        ar(20) = wwwpara(40)
        ar(21) = ""
        ar(22) = ""
        ar(23) = ""
        ar(24) = ""
        ar(25) = wwwpara(17)
        ar(26) = wwwpara(7)
        ar(27) = wwwpara(9)
        ar(28) = wwwpara(10)
        ar(29) = wwwpara(11)
        ar(30) = wwwpara(45)
        ar(31) = ""
        ar(32) = ""
        ar(33) = ""
        ar(34) = ""
        ar(35) = wwwpara(17)
        ar(36) = wwwpara(7)
        ar(37) = wwwpara(9)
        ar(38) = wwwpara(10)
        ar(39) = wwwpara(11)
        ar(40) = wwwpara(46)
        ar(41) = ""
        ar(42) = ""
        ar(43) = ""
        ar(44) = ""
        ar(45) = wwwpara(17)
        ar(46) = wwwpara(7)
        ar(47) = wwwpara(9)
        ar(48) = wwwpara(10)
        ar(49) = wwwpara(11)
        ar(50) = wwwpara(47)
        ar(51) = ""
        ar(52) = ""
        ar(53) = ""
        ar(54) = ""
        ar(55) = wwwpara(17)
        ar(56) = wwwpara(7)
        ar(57) = wwwpara(9)
        ar(58) = wwwpara(10)
        ar(59) = wwwpara(11)
        ar(60) = wwwpara(48)
        ar(61) = ""
        ar(62) = ""
        ar(63) = ""
        ar(64) = ""
        ar(65) = wwwpara(17)
        ar(66) = wwwpara(7)
        ar(67) = wwwpara(9)
        ar(68) = wwwpara(10)
        ar(69) = wwwpara(11)
        ar(70) = wwwpara(49)
        ar(71) = ""
        ar(72) = ""
        ar(73) = ""
        ar(74) = ""
        ar(75) = wwwpara(7)
        ar(76) = wwwpara(9)
        ar(77) = wwwpara(10)
        ar(78) = wwwpara(11)
        ar(79) = ""
        ar(80) = ""
        ar(81) = ""
        ar(82) = ""
        ar(83) = ""
        ar(84) = ""
        ar(85) = wwwpara(7)
        ar(86) = wwwpara(9)
        ar(87) = wwwpara(10)
        ar(88) = wwwpara(11)
        ar(89) = ""
        ar(90) = ""
        ar(91) = ""
        ar(92) = ""
        ar(93) = ""
        ar(94) = ""
        ar(95) = wwwpara(7)
        ar(96) = wwwpara(9)
        ar(97) = wwwpara(10)
        ar(98) = wwwpara(11)
        ar(99) = ""
        NumToWord = ""
        ' Slot 0 is filled but can never be returned, because of this range check.
        If num > 0 And num < 100 Then
            NumToWord = ar(num)
        End If

    End Function

End Class
