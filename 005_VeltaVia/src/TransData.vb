' Copies the rows of a CLDBCommon IESRecordset into either a disconnected ADO Recordset or a
' DataTable. Each conversion builds its columns from the source field names, types and scales,
' then reads the source from its current row to eof, so the source is left at eof afterwards.
' Date-typed values are passed on as "yyyy-MM-dd HH:mm:ss" strings. Option Compare Text makes
' string comparisons such as the "$ROWCID" check case-insensitive.
Option Compare Text
 
Public Class TransData
	''' <summary>
	''' 将CLDBCommon 的ESRecordset转为ADO的recordset
	''' </summary>
	''' <param name="rs">数据集</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Shared Function TransAdoRs(ByVal rs As CLDBCommon.IESRecordset) As ADODB.Recordset
		Dim iFields As Integer

		Dim i As Integer

		Dim fldValue As Object
		Dim fldName As String

		Dim NewAdoRS As New ADODB.Recordset
		Dim ScMaxScale As Integer

		On Error GoTo ErrHdl

		iFields = rs.fieldCount

		For i = 0 To iFields - 1

			fldName = rs.fieldName(i)
			' Unnamed fields get a generated name, e.g. field 3 becomes "NSC3", so each appended
			' field has a name.
			If String.IsNullOrEmpty(fldName) Then fldName = "NSC" & i

			NewAdoRS.Fields.Append(fldName, AdoRsType(rs.fieldType(i)), , ADODB.FieldAttributeEnum.adFldIsNullable)

			If NewAdoRS.Fields(i).Type = ADODB.DataTypeEnum.adNumeric Then
				NewAdoRS.Fields(i).NumericScale = rs.fieldScale(i)

				' A source scale of 0 is checked against the data. Every row is scanned for its
				' longest fraction, e.g. "12.5" and "3.125" give 3. The source is then rewound so
				' the copy loop below starts at the first row. A value starting with "." (IndexOf
				' = 0) is not counted.
				If NewAdoRS.Fields(i).NumericScale = 0 Then
					ScMaxScale = 0
					Do Until rs.eof
						fldValue = rs.Fields(i)
						If fldValue.ToString.IndexOf(".") > 0 Then
							ScMaxScale = Math.Max(ScMaxScale, fldValue.ToString.Split("."c)(1).Length)
						End If

						rs.MoveNext()
					Loop

					If ScMaxScale > 0 Then
						If NewAdoRS.Fields(i).NumericScale < ScMaxScale Then
							NewAdoRS.Fields(i).NumericScale = ScMaxScale
						End If
					End If

					rs.MoveFirst()
				End If

				NewAdoRS.Fields(i).Precision = 28
			End If
		Next

		With NewAdoRS
			.CursorType = ADODB.CursorTypeEnum.adOpenStatic
			.LockType = ADODB.LockTypeEnum.adLockOptimistic
			.ActiveConnection = Nothing   ' This makes it disconnected
		End With
		NewAdoRS.Open()

		Do Until rs.eof
			NewAdoRS.AddNew()

			For i = 0 To iFields - 1
				fldValue = rs.Fields(i)
				' Nothing becomes DBNull. For a date field, a value that IsDate accepts is stored
				' as a formatted string. Otherwise Continue For skips the assignment, and the
				' field keeps what AddNew gave it.
				If fldValue Is Nothing Then fldValue = DBNull.Value

				If Not fldValue.GetType().Equals(Type.GetType("System.DBNull")) Then
					If rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDATE Then
						fldValue = rs.Fields(i)
						If IsDate(fldValue) Then
							fldValue = Format(fldValue, "yyyy-MM-dd HH:mm:ss")
						Else
							fldValue = DBNull.Value
							Continue For
						End If
					End If
				End If

				NewAdoRS.Fields(i).Value = fldValue
			Next i

			rs.MoveNext()
		Loop

		' Puts the result on its first row only when the source reports rows.
		If rs.rowCount > 0 Then NewAdoRS.MoveFirst()

		Return NewAdoRS

ErrHdl:
		' Any error from ADO or from the source is rethrown as a plain Exception carrying only its
		' description.
		Throw New Exception(Err.Description)
	End Function

	''' <summary>
	''' 将esrs基本数据类型转换为ADO类型
	''' </summary>
	''' <param name="baseType"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Shared Function AdoRsType(ByVal baseType As CLDBCommon.ESDataTypes) As ADODB.DataTypeEnum
		Dim TP As ADODB.DataTypeEnum

		' Source codes 2, 4 and 1 map to ADO codes 3, 7 and 8, and code 3 maps to adNumeric. Every
		' other code falls back to adBSTR.
		If baseType = 2 Then
			TP = 3
		ElseIf baseType = 4 Then
			TP = 7
		ElseIf baseType = 1 Then
			TP = 8
		ElseIf baseType = 3 Then
            TP = ADODB.DataTypeEnum.adNumeric
        Else
			TP = ADODB.DataTypeEnum.adBSTR
		End If

		Return TP
	End Function

	''' <summary>
	''' 将esrs转换为DataTable
	''' </summary>
	''' <param name="rs">
	''' 数据集
	''' </param>
	''' <param name="linkCols">
	''' 扫描条码字段(用逗号分隔)
	''' </param>
	''' <param name="linkNos">
	''' 扫描条码值
	''' </param>
	''' <param name="rcIdColIdx"></param>
	''' <param name="rnColIdx"></param>
	''' <remarks>
	''' </remarks>
	Public Shared Function TransRs(ByVal rs As CLDBCommon.IESRecordset _
								  , Optional ByVal linkCols As String = "" _
								  , Optional ByVal linkNos(,) As String = Nothing _
								  , Optional ByRef rcIdColIdx As Integer = 0 _
								  , Optional ByRef rnColIdx As Integer = 0) As DataTable
		' A null source gives Nothing rather than an empty table.
		If rs Is Nothing Then Return Nothing

		Dim iFields As Integer
		Dim i, j, k As Integer

		Dim fldValue As Object
		Dim Values() As Object

		Dim blDt As Boolean

		Dim nDataRow As DataRow
		Dim ESRsType As CLDBCommon.ESDataTypes
		Dim nDataColumn As DataColumn

		iFields = rs.fieldCount

		Dim NewDT As New DataTable
		Dim strScale As String = ""
		Dim dtLst As New List(Of Integer)
		For i = 0 To iFields - 1

			nDataColumn = New DataColumn
			nDataColumn.ColumnName = rs.fieldName(i)
			ESRsType = rs.fieldType(i)
			nDataColumn.DataType = AdoType(ESRsType)

			' The 1-based positions of these columns are returned through the ByRef arguments. If
			' a column is absent, its argument keeps the caller's value.
			If rs.fieldName(i) = "$ROWCID" Then rcIdColIdx = i + 1
			If rs.fieldName(i) = "$ROWNUMBER" Then rnColIdx = i + 1

			If ESRsType = CLDBCommon.ESDataTypes.ESNUMERIC Then
				' The caption records the scale as a format pattern, e.g. scale 2 gives ".00" and
				' scale 0 gives an empty caption.
				strScale = StrDup(rs.fieldScale(i), "0")
				If String.IsNullOrEmpty(strScale) Then
					nDataColumn.Caption = ""
				Else
					nDataColumn.Caption = "." & strScale
				End If
			End If

			If ESRsType = CLDBCommon.ESDataTypes.ESDATE Then dtLst.Add(i)

			nDataColumn.AllowDBNull = True

			NewDT.Columns.Add(nDataColumn)
		Next

		j = 0
		k = 0

		' One array is reused for every row, and Rows.Add copies its values into a new row.
		ReDim Values(iFields - 1)
		Do Until rs.eof
			For i = 0 To iFields - 1
				fldValue = rs.Fields(i)
				If fldValue Is Nothing Then fldValue = DBNull.Value

				If Not IsDBNull(fldValue) AndAlso dtLst.Contains(i) Then
					If IsDate(fldValue) Then
						fldValue = Format(fldValue, "yyyy-MM-dd HH:mm:ss")
					Else
						fldValue = DBNull.Value
					End If
				End If

				Values(i) = fldValue
			Next

			NewDT.Rows.Add(Values)

			rs.MoveNext()
			j = j + 1
			k = 0
		Loop
		Return NewDT
	End Function

	''' <summary>
	''' 将esrs基本数据类型转换为数据集类型
	''' </summary>
	''' <param name="baseType"></param>
	''' <returns></returns>
	Friend Shared Function AdoType(ByVal baseType As CLDBCommon.ESDataTypes) As Type
		Dim TP As Type

		' Codes 2 and 3 both become Decimal, 4 becomes DateTime, and anything else becomes String.
		If baseType = 4 Then
			TP = Type.GetType("System.DateTime")
		ElseIf baseType = 2 Then
			TP = Type.GetType("System.Decimal")
		ElseIf baseType = 3 Then
			TP = Type.GetType("System.Decimal")
		Else
			TP = Type.GetType("System.String")
		End If

		Return TP
	End Function

	''' <summary>
	''' 检测某个字串是否存在于某个用分隔符分隔的字串中
	''' </summary>
	''' <param name="itemName"></param>
	''' <param name="itemList"></param>
	''' <param name="splitChar"></param>
	''' <returns></returns>
	''' <remarks>
	''' </remarks>
	Private Shared Function ItemExists(ByVal itemName As String _
									  , ByVal itemList As String _
									  , Optional ByVal splitChar As String = ",") As Boolean
		If String.IsNullOrEmpty(itemList) Then Return False

		' Wrapping both sides in the separator matches whole items only. For example, "b" in
		' "a,b,c" searches ",a,b,c," for ",b,", while "ab" finds no match. The comparison ignores
		' case.
		Return (splitChar & itemList & splitChar).IndexOf(splitChar & itemName & splitChar, StringComparison.OrdinalIgnoreCase) >= 0
	End Function
End Class
