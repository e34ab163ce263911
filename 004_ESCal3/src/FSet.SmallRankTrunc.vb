' Spreadsheet-style worksheet functions on FSet, each taking a ParamArray of Object arguments and
' turning bad input into an empty string or a fixed default instead of raising. SMALL and RANK
' gather the numeric arguments into an ordered list and report a 1-based position, SUMPRODUCT
' multiplies the first half of the arguments against the second half, and the date helpers fall
' back to constants. Errors are caught by On Error handlers or Try blocks and mapped to those
' fallback values.
Imports ESCal3.Utility
Imports Microsoft.VisualBasic.CompilerServices

Partial Public Class FSet
	Public Function SMALL(ByVal ParamArray args() As Object) As Object
		Dim i As Long, stlist As Collection
		Dim arglast As Long
		Dim pos As Long
		Const strErrValue = ""
		On Error GoTo no_name

		arglast = UBound(args)
		' The position is read from the second-to-last argument, not the last one; the final
		' argument is never read, and the data values are args(0) through args(arglast - 2).
		If Not IsNumeric(args(arglast - 1)) Then Return strErrValue
		pos = args(arglast - 1)
		If pos = 0 Or pos > arglast - 1 Then
			Return strErrValue
		ElseIf arglast = 1 Then ' rare case -- first arg is array
			Return args(0)
		End If

		stlist = New Collection

		For i = 0 To arglast - 2
			If IsNumeric(args(i)) Then
				' Each numeric value goes through InsertSorted so the Collection holds them in
				' order; non-numeric entries are skipped and do not count toward the position.
				InsertSorted(stlist, CDbl(args(i)))
			End If
		Next
		If pos > stlist.Count Then Return strErrValue

		' Collection items are 1-based, so pos maps directly to the pos-th stored value.
		Return stlist.Item(pos)

no_name:
		Return strErrValue
	End Function
	Public Function SUMPRODUCT(ByVal ParamArray args() As Object) As Object
		On Error GoTo no
		Dim i As Integer
		Dim x As Integer ' for arg length

		x = UBound(args)
		' UBound must be even and nonzero, so the argument count is odd and at least three.
		If x = 0 Or Not (x Mod 2 = 0) Then Return ""
		Dim t1 As Object
		Dim t2 As Object
		Dim total As Double
		total = 0

		x = x \ 2 ' only do half

		' For five arguments UBound is 4 and x is 2, so the pairs are (args(0), args(2)) and
		' (args(1), args(3)); args(4) is not used.
		For i = 1 To x
			t1 = ToBooleanNumber(args(i - 1))
			t2 = ToBooleanNumber(args(i - 1 + x))
			total += CDbl(t1) * CDbl(t2)
		Next
		Return total

no:
		Return "" ' only in case of error
	End Function
	Public Function SEARCH(ByVal ParamArray args() As Object) As Object
		Return ""
	End Function
#If False Then ' one copy is built: the fuller one in 062_ESCal3/src/FSet.vb
	Public Function ISERROR(ByVal ParamArray args() As Object) As Object
		If (IsNothing(args)) Then Return True
		If args(0) = _e(9934) OrElse args(0) = _e(9952) Then Return True
		Return False
	End Function
#End If
	Public Function Year1(ByVal ParamArray args() As Object) As Object
		Dim r As Object = 1900
		On Error GoTo handler
		' UBound must exceed zero, so at least two arguments are needed; with fewer, the default
		' 1900 is returned.
		If (IsArray(args) AndAlso UBound(args) > 0) Then

			r = Year(args(0))
		End If
out:
		Return r
handler:
		' Any conversion error jumps here and returns r unchanged, which is the default.
		Resume out
	End Function
	Public Function Month1(ByVal ParamArray args() As Object) As Object
		Dim r As Object = 1
		On Error GoTo handler
		If (IsArray(args) AndAlso UBound(args) > 0) Then

			r = Month(args(0))
		End If
out:
		Return r
handler:
		Resume out
	End Function
	Public Function Day1(ByVal ParamArray args() As Object) As Object
		Dim r As Object = 0
		On Error GoTo handler
		If (IsArray(args) AndAlso UBound(args) > 0) Then

			r = Day(args(0))
		End If
out:
		Return r
handler:
		Resume out
	End Function
#If False Then ' one copy is built: the fuller one in 062_ESCal3/src/FSet.vb
	Public Function GetBoolVal(ByVal val As Object) As Boolean
		If (TypeOf (val) Is Boolean) Then Return val
		If (val Is Nothing) Then Return False
		Try
			If (IsNumeric(val)) Then Return (val <> 0)
			If Not (TypeOf (val) Is String) Then
				val = val.ToString
			End If

			If NewLateBinding.LateGet(Nothing, GetType(Strings), _e(9964), New Object() {val}, Nothing, Nothing, Nothing) = _e(9978) Then
				val = False
			ElseIf NewLateBinding.LateGet(Nothing, GetType(Strings), _e(9992), New Object() {val}, Nothing, Nothing, Nothing) = _e(10006) Then
				val = True
			ElseIf val = _e(10018) Then
				val = False
			Else
				val = True
			End If
			Return val
		Catch ex As Exception
			'keep going with false
		End Try
		Return False
	End Function 'GetBoolVal
#End If
#If False Then ' one copy is built: the fuller one in 062_ESCal3/src/FSet.vb
	Public Function Trunc(ByVal ParamArray args() As Object) As Object
		' sample: TRUNC(1.5782, 2) => 1.57
		Dim factor, p1, p2, retval As Object
		Dim place As Integer, arglast As Integer
		Dim ts As String, decpos As Integer
		Try
			If Not IsArray(args) Then Return ""
			arglast = UBound(args)
			If arglast < 1 Then
				Return ""
			End If
			p1 = args(0)
			If Not IsValidValue(p1) Then Return "" ' return "" if p1 isn't set to a valid value
			p1 = CDbl(p1)
			factor = Fix(p1)
			If arglast = 1 Then
				Return factor
			End If
			p2 = args(1)
			' if p2 is not a number, then maybe it's a pointer to a number
			If Not IsNumeric(p2) AndAlso GetValueType(p2) <> 1 Then Return factor
			p2 = CInt(p2)
			If p2 = 0 Then
				Return factor
			End If
			place = GetSign(p1)
			p1 = System.Math.Abs(p1)
			If p2 < 0 Then
				p1 = Int(CDec(p1))
				' A negative place count clears digits left of the point: 1234 with p2 = -2 gives
				' 1234 - 34 = 1200.
				p1 = p1 - (p1 Mod (10 ^ (-1 * p2)))
			Else
				ts = CStr(p1)
				decpos = ts.IndexOf(_e(10034))
				If decpos >= 0 Then
					' has decimal places
					If ts.Length - (decpos + 1) <= p2 Then
						' we don't have to truncate; e.g. 1.3 is same as TRUNC(1.3, 1)
						GoTo done
					Else
						' Positive places are cut from the string form, so 1.5782 with p2 = 2
						' keeps "1.57".
						ts = ts.Substring(0, decpos + 1 + p2)
						p1 = CDbl(ts)
					End If
				End If
			End If
done:
			factor = place * p1
			retval = factor
		Catch ex As Exception
			Return ""
		End Try
		Return retval
	End Function
#End If
	Public Function RANDBETWEEN(ByVal ParamArray args() As Object) As Integer
		Dim num1, num2 As Integer
		Try
			num1 = args(0)
			num2 = args(1)
			' For num1 = 3 and num2 = 5 the width is 3; a RAND() result of 0.5 gives Int(1.5) + 3
			' = 4. Any conversion failure returns 0.
			Return Int((num2 - num1 + 1) * RAND()) + num1
		Catch ex As Exception
			Return 0
		End Try
	End Function
	Public Function RANK(ByVal ParamArray args() As Object) As Object
		Dim i As Integer
		Dim newList As List(Of Double)
		Dim compVal As Double
		Dim IgnoreLastParam As Boolean = False
		Dim ascOrder As Boolean = False
		Try
			If (args(args.Length - 1) Is Nothing) Then
				' A trailing Nothing is dropped before the optional order flag is checked.
				ReDim Preserve args(args.Length - 2)
			End If
			If (args.Length < 2) Then Return ""
			If (IsNumeric(args(args.Length - 1))) Then
				' A trailing 0 or 1, or True or False, is always taken as the order flag and never
				' as a list value; 1 or True means ascending.
				If (args(args.Length - 1) = 0 OrElse args(args.Length - 1) = 1) Then
					IgnoreLastParam = True
					ascOrder = (args(args.Length - 1) = 1)
				End If
			End If


			If (args(args.Length - 1) IsNot Nothing) Then
				If (args(args.Length - 1).ToString() = "False" OrElse args(args.Length - 1).ToString() = "True") Then
					IgnoreLastParam = True
					ascOrder = (args(args.Length - 1).ToString = "True")
				End If
			End If


			compVal = CDbl(args(0))
			newList = New List(Of Double)
			For i = 1 To args.Length - IIf(IgnoreLastParam, 2, 1)
				If IsNumeric(args(i)) Then
					newList.Add(CDbl(args(i)))
				End If
			Next
			newList.Sort()
			' Without a flag the list is descending, so RANK(5, 3, 5, 7) sorts to 7, 5, 3 and
			' returns 2. Duplicates share the index of their first occurrence.
			If Not ascOrder Then newList.Reverse()
			If (newList.Contains(compVal)) Then Return newList.IndexOf(compVal) + 1
			Return ""
		Catch ex As Exception

			Return ""
		End Try
	End Function
End Class
