' Reads a worksheet range's values through the operator object and reshapes single-column results
' so callers get a row-count-sized, zero-based one-column array. It also maps a base value type to
' a database column type.
Imports ADODB
Imports CLDBCommon
Imports ESCore3
Imports ESDm
Imports ESFpCore
Imports ESSocket
Imports Excel = Microsoft.Office.Interop.Excel
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO

Partial Friend Class XlCaseBook
    Inherits XlBook



#Region "大值类型判断"


#End Region











    ''' <summary>
    '''
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <param name="asOne">是否当前单元格单元值输出，而不含关联区域</param>
    ''' <param name="ignoreZero"></param>
    ''' <returns></returns>
    ''' <remarks>旧代码getRng_1</remarks>
    Friend Function GetRngVal_(ByRef rng As XlRng, Optional asOne As Boolean = False,
                    Optional ignoreZero As Boolean = False, Optional ByRef address As String = "") As Object
        ' The address argument is passed by reference, so it may come back filled. The reshaping
        ' branch below relies on that value.
        Dim v1 As Object = m_oOperator.GetRngVal_(rng.sheetIdx, rng.r1, rng.c1, rng.r2, rng.c2, ignoreZero, address, asOne)
        Dim v3(,) As Object
        Dim rowStart As Integer, colStart As Integer, rowEnd As Integer, colEnd As Integer
        Dim rowRef As Integer

        ' Only the top-left element v1(1,1) is returned. This assumes the returned array is
        ' 1-based.
        If asOne Then
            GetRngVal_ = v1(1, 1)
            Return GetRngVal_

        ElseIf rng.c1 = rng.c2 AndAlso rng.r2 - rng.r1 + 1 < UBound(v1) Then
            '查询行数大于range框大小，防止overflow发生。
            ReDim v3(rng.r2 - rng.r1, 0)
            ' Array.Copy walks a 2-D array in row-major order. For rows 3 to 5 it copies the first
            ' three elements into v3(0..2, 0), dropping the extra rows.
            Array.Copy(v1, v3, rng.r2 - rng.r1 + 1)
            v1 = v3

        ElseIf rng.c1 = rng.c2 AndAlso (rng.r2 - rng.r1 + 1 = UBound(v1)) AndAlso v1.length <> (rng.r2 - rng.r1 + 1) Then
            '一列值但仅实际一个单元格地址，这样的二维数组访问出错
            If Not String.IsNullOrEmpty(address) Then
                Try
                    ' Parses the returned address into its start and end row and column.
                    XlFunc.RngBound(address, rowStart, colStart, rowEnd, colEnd, "")
                    ReDim v3(rng.r2 - rng.r1, 0)
                    ' This is the requested column's 1-based position inside the returned block.
                    ' With c1 = 5 and colStart = 3, it gives index 3.
                    rowRef = rng.c1 - colStart + 1
                    For r As Integer = 1 To rng.r2 - rng.r1 + 1
                        '--- v1 实际为 1行[行数组]
                        v3(r - 1, 0) = v1(r, rowRef)
                    Next
                    GetRngVal_ = v3
                    Return GetRngVal_
                Catch ex As Exception
                    ' Any parse or index failure falls back to the unshaped values.
                    GetRngVal_ = v1
                    Return GetRngVal_
                End Try
            Else
                GetRngVal_ = v1
                Return GetRngVal_
            End If
        End If

        GetRngVal_ = v1

    End Function

    ''' <summary>
    ''' Numbers map to double and dates to datetime. Every other base type is stored as varchar.
    ''' </summary>
    Private Function DbType_(bt As CESEnum_BaseType) As CLDBCommon.ESDataTypes
        Select Case bt
            Case CESEnum_BaseType.cstBln_Number
                Return CLDBCommon.ESDataTypes.ES_DOUBLE
            Case CESEnum_BaseType.cstBln_Date
                Return CLDBCommon.ESDataTypes.ES_DATETIME
            Case Else
                Return CLDBCommon.ESDataTypes.ES_VARCHAR
        End Select
    End Function


End Class
