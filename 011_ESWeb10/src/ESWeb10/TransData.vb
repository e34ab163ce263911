' Copies an IESRecordset into a disconnected ADODB.Recordset (TransAdoRs) or a DataTable
' (TransRs). Each first builds the schema column by column, mapping ES data types through
' AdoRsType or AdoType, then copies rows from the source's current position to eof. Nothing
' becomes DBNull, and date-text values are reformatted with "General Date" or nulled when they are
' not dates. TransAdoRs also scans decimal columns that declare zero scale to find the real
' fraction digits and rewinds the source after each scan. Both leave the source positioned at eof.
Imports Microsoft.VisualBasic
Imports System.Data
Imports CLDBCommon
Imports System.Data.SqlClient

Namespace ESWeb10
Public Class TransData

    Friend Shared Function TransAdoRs(ByVal rs As IESRecordset) As ADODB.Recordset
        Dim i As Integer
        Dim colCount As Integer
        Dim fldName As String
        Dim fldVal As Object
        Dim adoRs As New ADODB.Recordset
        Dim fldMaxScale As Integer
        Dim fldVal2 As Object

        On Error GoTo ErrorHandler
        colCount = rs.fieldCount

        For i = 0 To colCount - 1
            fldName = rs.fieldName(i)
            If String.IsNullOrEmpty(fldName) Then
                ' Gives unnamed columns a name from their position so Append receives one, e.g.
                ' the third unnamed column becomes col2.
                fldName = "col" & i
            End If
            ' Defined size 0 leaves sizing to the type. Nullable so DBNull values can be stored.
            adoRs.Fields.Append(fldName, AdoRsType(rs.fieldType(i)), 0, ADODB.FieldAttributeEnum.adFldIsNullable)
            If adoRs.Fields(i).Type = ADODB.DataTypeEnum.adDecimal Then
                adoRs.Fields(i).NumericScale = rs.fieldScale(i)
                ' A zero declared scale may hide fractional values in later rows. Scanning "12",
                ' "3.5" and "7.125" gives a scale of 3. A dot at index 0 such as ".5" is not
                ' counted because IndexOf must be above 0.
                If adoRs.Fields(i).NumericScale = 0 Then
                    '数值小数点位数，第一列如果是整数，后面行却是小数的情况于格式设定
                    fldMaxScale = 0
                    While Not rs.eof
                        fldVal2 = rs.fields(i)
                        If fldVal2 IsNot Nothing AndAlso fldVal2.ToString.indexof(".") > 0 Then
                            fldMaxScale = Math.Max(fldMaxScale, fldVal2.ToString.Split(".")(1).Length)
                        End If
                        rs.MoveNext()
                    End While
                    If fldMaxScale > 0 Then
                        If adoRs.Fields(i).NumericScale < fldMaxScale Then
                            adoRs.Fields(i).NumericScale = fldMaxScale
                        End If
                    End If
                    ' Rewinds so the next column's scan and the row copy both start from the first
                    ' row.
                    rs.MoveFirst()
                End If
                ' Every decimal column gets precision 28, whatever its scale.
                adoRs.Fields(i).Precision = 28
            End If
        Next
        With adoRs
            .CursorType = ADODB.CursorTypeEnum.adOpenStatic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            ' With no connection and no source, Open creates an empty in-memory recordset that
            ' rows can be added to.
            .ActiveConnection = Nothing
        End With
        adoRs.Open()
        Do While Not rs.eof
            adoRs.AddNew()
            For i = 0 To colCount - 1
                fldVal = rs.fields(i)
                If fldVal Is Nothing Then
                    fldVal = DBNull.Value
                End If
                If fldVal.GetType.Equals(Type.GetType("System.DBNull")) Then
                Else
                    ' Date text is normalised to a string before ADO stores it in the adDate
                    ' field.
                    If rs.fieldType(i) = CLDBCommon.ESDataTypes.esdtDateText Then
                        fldVal = rs.fields(i)
                        If IsDate(fldVal) Then
                            fldVal = Format(fldVal, "General Date")
                        Else
                            fldVal = DBNull.Value
                            ' Skips the assignment, so a non-date value leaves that field unset in
                            ' the new row.
                            Continue For
                        End If

                    End If
                End If
                adoRs.Fields(i).Value = fldVal
            Next
            rs.MoveNext()
        Loop
        ' Repositioning is skipped when the source reported no rows.
        If rs.rowCount > 0 Then adoRs.MoveFirst()
        Return adoRs
ErrorHandler:
        ' The rethrown exception carries only the error message text.
        Throw New Exception(Err.Description)
    End Function

    ''' <summary>
    ''' Booleans and all unlisted types become adBSTR, so they are stored as text.
    ''' </summary>
    Private Shared Function AdoRsType(ByVal baseType As CLDBCommon.ESDataTypes) As ADODB.DataTypeEnum
        Dim ret As ADODB.DataTypeEnum
        Select Case baseType
            Case CLDBCommon.ESDataTypes.esdtInteger
                ret = ADODB.DataTypeEnum.adInteger
            Case CLDBCommon.ESDataTypes.esdtDateText
                ret = ADODB.DataTypeEnum.adDate
            Case CLDBCommon.ESDataTypes.esdtBoolean
                ret = ADODB.DataTypeEnum.adBSTR
            Case CLDBCommon.ESDataTypes.esdtCurrency
                ret = ADODB.DataTypeEnum.adDecimal
            Case Else
                ret = ADODB.DataTypeEnum.adBSTR
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' The ByRef indexes receive the 1-based position of the "_rcId" and "_rn" columns. For
    ''' example, "_rn" as the fourth column sets rnColIdx to 4. They keep the caller's value when
    ''' the column is absent.
    ''' </summary>
    Public Shared Function TransRs(ByVal rs As IESRecordset, Optional ByVal linkCols As String = "", Optional ByVal linkNos As String(,) = Nothing, Optional ByRef rcIdColIdx As Integer = 0, Optional ByRef rnColIdx As Integer = 0) As DataTable
        If rs Is Nothing Then Return Nothing

        Dim i As Integer
        Dim colCount As Integer

        Dim fldVal As Object


        colCount = rs.fieldCount

        Dim dataTb As New DataTable
        Dim dataCol As DataColumn
        Dim fldType As CLDBCommon.ESDataTypes
        Dim numFmtStr As String = ""
        Dim dateFldIdxLst As New List(Of Integer)

        For i = 0 To colCount - 1
            dataCol = New DataColumn
            dataCol.ColumnName = rs.fieldName(i)
            fldType = rs.fieldType(i)
            dataCol.DataType = AdoType(fldType)
            If rs.fieldName(i) = "_rcId" Then
                rcIdColIdx = i + 1
            End If
            If rs.fieldName(i) = "_rn" Then
                rnColIdx = i + 1
            End If

            If fldType = CLDBCommon.ESDataTypes.esdtCurrency Then
                ' The Caption holds a number format, not a title. Scale 2 gives "##" and so
                ' "0.##", while scale 0 gives an empty caption.
                numFmtStr = StrDup(rs.fieldScale(i), "#")
                If String.IsNullOrEmpty(numFmtStr) Then
                    dataCol.Caption = ""
                Else
                    dataCol.Caption = "0." & numFmtStr
                End If
            End If
            If fldType = CLDBCommon.ESDataTypes.esdtDateText Then
                ' Records date columns so the row loop checks only those indexes.
                dateFldIdxLst.Add(i)
            End If
            dataCol.AllowDBNull = True
            dataTb.Columns.Add(dataCol)
        Next

        Dim rowIdx As Integer = 0
        Dim fldIdx As Integer = 0
        ' One buffer is reused for every row. Rows.Add copies its values into a new row.
        Dim rowDatas(colCount - 1) As Object

        Do While Not rs.eof
            For fldIdx = 0 To colCount - 1
                fldVal = rs.fields(fldIdx)
                If fldVal Is Nothing Then
                    fldVal = DBNull.Value
                End If
                If IsDBNull(fldVal) Then
                Else
                    If dateFldIdxLst.Contains(fldIdx) Then
                        If IsDate(fldVal) Then
                            ' Produces a string in the current culture's general date form before
                            ' it is stored in the DateTime column.
                            fldVal = Format(fldVal, "General Date")
                        Else
                            fldVal = DBNull.Value
                        End If
                    End If
                End If

                rowDatas(fldIdx) = fldVal
            Next
            dataTb.Rows.add(rowDatas)
            rs.MoveNext()
            rowIdx += 1
            fldIdx = 0
        Loop
        Return dataTb

    End Function


    ''' <summary>
    ''' Maps ES types to CLR column types. Booleans and any unlisted type become String.
    ''' </summary>
    Friend Shared Function AdoType(ByVal baseType As CLDBCommon.ESDataTypes) As Type
        Dim ret As Type
        Select Case baseType
            Case CLDBCommon.ESDataTypes.esdtInteger
                ret = Type.GetType("System.Int32")
            Case CLDBCommon.ESDataTypes.esdtDateText
                ret = Type.GetType("System.DateTime")
            Case CLDBCommon.ESDataTypes.esdtCurrency
                ret = Type.GetType("System.Decimal")
            Case Else
                ret = Type.GetType("System.String")
        End Select
        Return ret
    End Function

    Private Shared Function ItemExists(ByVal itemName As String, ByVal itemList As String, Optional ByVal splitChar As String = ",") As Boolean

        If String.IsNullOrEmpty(itemList) Then Return False
        ' Wraps both the list and the item in separators so only whole items match, ignoring case.
        ' For "a,bc", the item "b" is not found but "BC" is.
        Return (splitChar & itemList & splitChar).IndexOf(splitChar & itemName & splitChar, StringComparison.OrdinalIgnoreCase) >= 0
    End Function
End Class
End Namespace
