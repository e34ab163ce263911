' Moves values between the workbook's cells and the case's databases, and drives how stored data
' is shown on the sheets. GetRngVal_ reads a cell range through m_oOperator. Xl_getV normalises
' each value by base type and decides whether it counts as null. Xl_getFldValue2Arr_ and
' Xl_2_localDb_1 build on these two; Xl_2_localDb_1 updates the local row keyed by m_sKk and then
' calls ComputeFileBase64 for attachment fields. The show routines pick ShowData_1_, ShowData_n_
' or ShowData_match from each XlTable's style, and ShowDataOnOpenCase_ runs InsRCOnOpenCase_
' before any table is shown. Option Compare Text makes every string comparison here
' case-insensitive, including key = t.LocalName and the "*" permission test.
Option Compare Text

Imports System.Runtime.InteropServices
Imports ADODB
Imports CLDBCommon
Imports ESBarCode
Imports ESCore
Imports System.Data.Common
Imports System.Collections.Generic
Imports ICSharpCode.SharpZipLib
Imports System.Collections

Partial Friend Class XlCaseBook
    Inherits XlBook

    '定义附属XlTable对象集合

    ''' <summary>
    '''   取操作对象中的值
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <param name="asOne"></param>
    ''' <param name="ignoreZero"></param>
    ''' <param name="address">地址相关的字段时，通过address返回实际的Rng地址，主要用于表单的auditdata</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetRngVal_( _
                ByRef rng As XlRng, _
                Optional ByVal asOne As Boolean = False, _
                Optional ByVal ignoreZero As Boolean = False, _
                Optional ByRef address As String = "") As Object

        Dim v As Object
        Dim x As Object
        Dim y As Object
        ' The returned array is indexed from 1 here, with v(1, 1) as the top-left cell. address is
        ' passed by reference and may come back holding the actual range address, which the
        ' single-column branch below parses.
        v = m_oOperator.GetRngVal(rng.sheetIdx, rng.r1, rng.c1, rng.r2, rng.c2, ignoreZero, address, asOne)

        If asOne = True Then
            ' With asOne, only the top-left cell is returned, as a scalar, whatever the size of
            ' the range.
            x = v(1, 1)
            GetRngVal_ = x
        Else

            '一行时，不是二维的
            If rng.c1 = rng.c2 Then

                ' This applies to single-column ranges only (c1 = c2). When the array has more
                ' rows than the range asks for, the first n elements in storage order are copied
                ' into a zero-based n-by-1 array. For example, rows 5 to 7 give n = 3, and with
                ' UBound(v) = 5 the result is t(0 To 2, 0).
                If rng.r2 - rng.r1 + 1 < UBound(v) Then

                    Dim t(0 To rng.r2 - rng.r1, 0) As Object

                    Array.Copy( _
                        v, t, rng.r2 - rng.r1 + 1)

                    y = t

                    GetRngVal_ = y
                ElseIf rng.r2 - rng.r1 + 1 = UBound(v) AndAlso v.GetLength() <> rng.r2 - rng.r1 + 1 Then

                    If Not String.IsNullOrEmpty(address) Then

                        '通过address，重构一个Rng变量
                        Dim c, c2, r, r2 As Integer

                        Try
                            ' Parses address into r, c, r2 and c2; only c is used, to find where
                            ' rng's column sits inside v.
                            XlFunc.RngBound(address, _
                                    r, c, r2, c2, "")

                            '一定是一行
                            Dim x2(0 To rng.r2 - rng.r1, 0) As Object

                            Dim j2, i2 As Integer
                            ' With address starting at column c = 3 and rng.c1 = 5, j2 = 5 - 3 + 1
                            ' = 3, so the third column of v is copied into the zero-based x2, one
                            ' row per element.
                            j2 = rng.c1 - c + 1
                            For i2 = 1 To rng.r2 - rng.r1 + 1
                                x2(i2 - 1, 0) = v(i2, j2)
                            Next

                            GetRngVal_ = x2
                        Catch ex As Exception
                            ' Any failure while parsing or indexing falls back to returning v
                            ' unchanged.
                            GetRngVal_ = v
                        End Try
                    Else
                        GetRngVal_ = v
                    End If
                Else
                    GetRngVal_ = v
                End If
            Else
                GetRngVal_ = v
            End If
        End If

    End Function

    ''' <summary>
    ''' Maps a base type to the column type used when writing to the database: Num to Number, Bln to
    ''' Boolean, and every other member to Text, including members that have no case here.
    ''' </summary>
    Private Function DbType_(ByVal bt As CESEnum_BaseType) As CLDBCommon.ESDataTypes

        Select Case bt
            Case CESEnum_BaseType.Num
                DbType_ = CLDBCommon.ESDataTypes.Number
            Case CESEnum_BaseType.Bln
                DbType_ = CLDBCommon.ESDataTypes.Boolean
            Case Else
                DbType_ = CLDBCommon.ESDataTypes.Text
        End Select

    End Function

    ''' <summary>
    ''' Reads the field's cells, clipped to rngLimit when hasMatchRng is set. For each non-empty
    ''' cell it loads the key, sheet, field, absolute row and column, and the cell value into the
    ''' parameters for a BbFormulaFldValue statement on dba.
    ''' </summary>
    Private Sub FldVal_2_xlCell_( _
               ByRef f As XlField, _
               ByVal dba As CLDBCommon.IDBAccessor, _
               Optional ByVal hasMatchRng As Boolean = False, _
               Optional ByRef rngLimit As XlRng = Nothing, _
               Optional ByVal style As CESEnum_TabStyle = CESEnum_TabStyle.simple)

        '2012 0215 :规范化测试时暂没加上
        '先从服务端查询出值来
        '查询fld的sql语句
        Dim sSql_ As String = "select auditdata from BbFormulaFldValue" & m_sSuf & _
                " where kk=:kk and fldid=:fldid"

        Dim cesP As New CLDBCommon.cESParams
        cesP.SetText(0, "kk", m_sKk, False, False, Nothing)
        cesP.SetText(1, "fldid", f.fldId, False, False, Nothing)
        dba.ExecSql(sSql_, cesP, , False)

        Dim objsVal(,) As Object
        Dim r1, c1, r2, c2 As Integer
        r1 = f.Rng.r1
        c1 = f.Rng.c1
        r2 = f.Rng.r2
        c2 = f.Rng.c2

        Dim rng As XlRng
        '这里，有可能先要根据rngLimit确定要更新的范围
        If hasMatchRng = True Then

            ' The table style decides which axis rngLimit replaces: byRow takes its rows, byCol
            ' its columns and cross both. With any other style the field's own bounds are kept,
            ' though SetRng is still applied to the clone.
            If style = CESEnum_TabStyle.byRow Then
                r1 = rngLimit.r1
                r2 = rngLimit.r2
            ElseIf style = CESEnum_TabStyle.byCol Then
                c1 = rngLimit.c1
                c2 = rngLimit.c2
            ElseIf style = CESEnum_TabStyle.cross Then
                r1 = rngLimit.r1
                r2 = rngLimit.r2
                c1 = rngLimit.c1
                c2 = rngLimit.c2
            End If

            rng = f.Rng.Clone()
            rng.SetRng(r1, c1, r2, c2)
        Else
            rng = f.Rng
        End If
        objsVal = Me.GetRngVal_(rng, False, True)

        sSql_ = "select top 1 * "
        sSql_ = sSql_ & " from BbFormulaFldValue" & m_sSuf

        Dim cesP_ As CLDBCommon.cESParams
        cesP_ = New CLDBCommon.cESParams

        Dim i, j, i1, i2 As Integer
        ' i2 is the row bound (first dimension) and i1 the column bound; both loops start at 1.
        i2 = UBound(objsVal, 1)
        i1 = UBound(objsVal, 2)

        For i = 1 To i2
            For j = 1 To i1
                '如果不为空
                If objsVal(i, j) <> "" Then
                    ' Nothing compares equal to "" in Visual Basic, so blank and missing cells are
                    ' skipped alike. Sheet coordinates are rebuilt from the array position: with
                    ' r1 = 10, i = 1 is row 10 and i = 3 is row 12.
                    cesP_.SetText(0, "kk", m_sKk, False, False, Nothing)
                    cesP_.SetInt(1, "idx", f.sheetId, False, Nothing)
                    cesP_.SetInt(2, "fldid", f.fldId, False, Nothing)
                    cesP_.SetInt(3, "r", i + r1 - 1, False, Nothing)
                    cesP_.SetInt(4, "c", j + c1 - 1, False, Nothing)
                    cesP_.SetText(5, "auditdata", objsVal(i, j), False, False, Nothing)
                End If
            Next
        Next

        dba.ExecSql(sSql_, cesP_, , False)

    End Sub

    ''' <summary>
    ''' Collects barcode triggers for the fields named in flds, a comma list of items shaped
    ''' tableKey$fld1|fld2, for example "A$x|y,B$z". Each tableKey is resolved through m_oTabs to an
    ''' ESRtTable, whose Id gives the XlTable key "t" &amp; Id. Only hBarcodeTabs and barcodeTabs
    ''' reach the caller; the rule collections handed to GetTriggerObjs are local and dropped.
    ''' </summary>
    Private Sub GetTriggerBarcodeOnFlds( _
           ByVal flds As String, _
           ByRef hBarcodeTabs As System.Collections.Generic.Dictionary(Of String, String), _
           ByRef barcodeTabs As String)

        On Error GoTo lErr

        Dim b_() As String
        Dim f() As String, i As Integer, j As Integer
        Dim hTabs As New Dictionary(Of String, String)
        Dim tabs As String = ""

        Dim t As XlTable
        Dim tab As ESRtTable

        f = Split(flds, ",")
        For i = 0 To UBound(f)

            tab = m_oTabs.Item(Split(f(i), "$")(0))

            t = m_oXlTabs.Item("t" & tab.Id)
            b_ = Split(Split(f(i), "$")(1), "|")

            For j = 0 To UBound(b_)

                GetTriggerObjs( _
                t.LocalName, _
                t.Item(b_(j)), hTabs, tabs, hBarcodeTabs, barcodeTabs, "")
            Next

        Next i

        Exit Sub
lErr:
        ' On any error the remaining items are skipped and the error is recorded in m_err.
        AssignErr(m_err, CType(Err.Number, String), Err.Description, "XlCaseBook.GetTriggerBarcodeOnFlds")
    End Sub

    ''' <summary>
    ''' Walks fields like GetTriggerBarcodeOnFlds, but with different separators: items split on
    ''' "|", table and field list on ".", and fields on ",", for example "t1.x,y|t2.z". The table
    ''' key goes straight to m_oXlTabs, and both rule and barcode results accumulate in the caller's
    ''' collections.
    ''' </summary>
    Private Sub GetTriggerRulesOnFlds( _
           ByVal flds As String, _
           ByRef hTabs As System.Collections.Generic.Dictionary(Of String, String), _
           ByRef tabs As String, _
           ByRef hBarcodeTabs As System.Collections.Generic.Dictionary(Of String, String), _
           ByRef barcodeTabs As String)

        On Error GoTo lErr

        Dim b_() As String
        Dim f() As String, i As Integer, j As Integer

        Dim t As XlTable

        f = Split(flds, "|")
        For i = 0 To UBound(f)
            t = m_oXlTabs.Item(Split(f(i), ".")(0))
            b_ = Split(Split(f(i), ".")(1), ",")

            For j = 0 To UBound(b_)
                GetTriggerObjs( _
                t.LocalName, _
                t.Item(b_(j)), hTabs, tabs, hBarcodeTabs, barcodeTabs, "")
            Next

        Next i

lExit:
        Exit Sub
lErr:
        AssignErr(m_err, CType(Err.Number, String), Err.Description, "XlCaseBook.GetTriggerRulesOnFlds")
        ' After the error is recorded, Resume lExit clears the error state and leaves.
        Resume lExit
    End Sub

    ''' <summary>
    ''' 显示指定字段数据
    ''' </summary>
    ''' <param name="flds"></param>
    ''' <remarks></remarks>
    Friend Sub ShowDataOnFlds( _
           ByVal flds As String, _
          Optional ByVal callByOpenCase As Boolean = True, _
          Optional ByRef withmark As Boolean = False)

        ' Shows stored data for the listed fields. flds is split on "|" into items shaped
        ' table$field, and each item is shown through one XlTable.
        On Error GoTo lErr
        Dim b_() As String, i1 As Boolean
        Dim i As Integer

        '禁用刷新
        Dim drf As Boolean = False
        '禁用事件
        Dim de As Boolean = False
        ' The Boolean results of DisableRefresh and DisableEvent decide at lExit whether
        ' EnableRefresh and EnableEvent are called, so only a state changed here is restored.
        drf = Me.DisableRefresh()
        de = Me.DisableEvent()
        '不是打开案件调用的话，先解保护，打开案件调用的话还没保护
        If callByOpenCase = False Then
            ' i1 records whether UnProtectBook removed protection; ProtectBook is called again at
            ' lExit only in that case.
            i1 = Me.UnProtectBook()
        End If

        b_ = Split(flds, "|")

        Dim t As XlTable = Nothing
        Dim f As String

        For i = 0 To UBound(b_)
            t = m_oXlTabs.Item(Split(b_(i), "$")(0))
            f = Split(b_(i), "$")(1)
            ' When the key is not an XlTable name, the part before the first "." is tried with the
            ' suffixes code, name and value, in that order. The first table whose FldsList holds
            ' the field is kept; if neither code nor name holds it, the value table is used.
            If t Is Nothing Then
                t = m_oXlTabs.Item(Split(b_(i), ".")(0) & "code")
                If ItemExists(f, t.FldsList) = False Then
                    t = m_oXlTabs.Item(Split(b_(i), ".")(0) & "name")
                    If ItemExists(f, t.FldsList) = False Then
                        t = m_oXlTabs.Item(Split(b_(i), ".")(0) & "value")
                    End If
                End If
            End If

            ' Simple tables always go to ShowData_1_. Otherwise withmark sends every style to
            ' ShowData_match with the mark argument True. Without withmark, byCol and byRow use
            ' ShowData_n_, and any other style uses ShowData_match.
            If t.Style = CESEnum_TabStyle.simple Then
                Me.ShowData_1_(t, callByOpenCase, f)

            ElseIf withmark = True Then
                Me.ShowData_match(t, callByOpenCase, f, True)
            Else
                If t.Style = CESEnum_TabStyle.byCol OrElse t.Style = CESEnum_TabStyle.byRow Then
                    Me.ShowData_n_(t, callByOpenCase, f)
                Else
                    Me.ShowData_match(t, callByOpenCase, f)
                End If
            End If
        Next i

lExit:
        ' Resume Next lets each restore step run even if an earlier one fails. Errors from the
        ' loop also arrive here through Resume lExit, so protection, events and refresh are
        ' restored on both paths.
        On Error Resume Next
        '不是打开案件调用的话，若前面加了保护，则需要重新加回来
        If callByOpenCase = False Then
            If i1 = True Then
                ProtectBook()
            End If
        End If
        '若前面禁用了事件，则需要解除
        If de = True Then
            Me.EnableEvent()
        End If

        If drf = True Then
            Me.EnableRefresh()
        End If
        Exit Sub
lErr:
        AssignErr(m_err, CType(Err.Number, String), Err.Description, "XlCaseBook.ShowDataOnFlds")
        Resume lExit
    End Sub

    Friend Sub ShowDataOnOpenCase_()

        Dim drf As Boolean = False
        '禁用刷新
        Try
            ' Refresh is disabled only when IsOneSheetOpened is false, and Finally re-enables it
            ' only when DisableRefresh returned True.
            If Not m_oOperator.IsOneSheetOpened Then
                drf = Me.DisableRefresh()
            End If

            'Start 2012 0216 添加行插入处理
            InsRCOnOpenCase_()
            'End 2012 0216 添加行插入处理

            Dim n_, i As Integer

            ' InsRCOnOpenCase_ has already run by this point, so rows or columns for byRow and
            ' byCol tables are inserted before any table is shown.
            n_ = m_oXlTabs.Count
            Dim t As XlTable
            ' m_oXlTabs is indexed from 1 to Count.
            For i = 1 To n_
                t = m_oXlTabs.Item(i)

                If t.Style = CESEnum_TabStyle.simple Then
                    Me.ShowData_1_(t, True)
                ElseIf t.Style = CESEnum_TabStyle.cross Then
                    Me.ShowData_match(t, True)
                Else
                    ' With login action XML and a non-empty m_hOrder, each non-simple, non-cross
                    ' table goes through the m_hOrder keys and calls ShowData_Reorder for a key
                    ' equal to its LocalName, compared case-insensitively. Continue For then skips
                    ' ShowData_n_, also for tables that have no key.
                    If Not String.IsNullOrEmpty(gModule.g_sCmdLoginActionXml) Then
                        '如果有预加载数据，则优先使用
                        If Not m_hOrder Is Nothing AndAlso m_hOrder.Count > 0 Then
                            Dim key As String
                            For Each key In m_hOrder.Keys
                                If key = t.LocalName Then
                                    ShowData_Reorder(key, CStr(m_hOrder(key)))
                                End If
                            Next
                            Continue For
                        End If

                        Me.ShowData_n_(t, True)
                    Else
                        ' Without login action XML, ShowData_n_ is called with the extra arguments
                        ' 1 and 0.
                        Me.ShowData_n_(t, True, , , 1, , 0)
                    End If
                End If
            Next i

        Catch ex As Exception
            ' Errors are reported and not rethrown, and the Finally block still restores refresh.
            EchoError(ex, Err.Number, "XlCaseBook.ShowDataOnOpenCase_", ExcelAppHwnd)
        Finally
            If drf Then
                Me.EnableRefresh()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Handles refresh the same way as ShowDataOnOpenCase_, but passes only simple-style tables on,
    ''' to ShowSysVarData_1_; other styles are skipped.
    ''' </summary>
    Friend Sub ShowSysVarDataOnOpenCase_()
        Dim drf As Boolean = False
        Try
            If Not m_oOperator.IsOneSheetOpened Then
                drf = Me.DisableRefresh()
            End If
            Dim n_, i As Integer
            n_ = m_oXlTabs.Count
            Dim t As XlTable
            For i = 1 To n_
                t = m_oXlTabs.Item(i)
                If t.Style = CESEnum_TabStyle.simple Then
                    Me.ShowSysVarData_1_(t)
                End If
            Next i
        Catch ex As Exception
            EchoError(ex, Err.Number, "XlCaseBook.ShowDataOnOpenCase_", ExcelAppHwnd)
        Finally
            If drf Then
                Me.EnableRefresh()
            End If
        End Try
    End Sub

#Region " Insert Rows when Opencase "
    ''' <summary>
    ''' For each byRow or byCol table, compares the record count in its local table (LocalName plus
    ''' m_sSuf) with t.RecNum and acts on the surplus after the table's last row or column. With
    ''' onlyAdjustFldRange, AdjustDtRng is called instead of InsertRow.
    ''' </summary>
    Private Sub InsRCOnOpenCase_(Optional ByVal onlyAdjustFldRange As Boolean = False)
        Dim ci, insCount, ai, cr As Integer
        cr = m_oXlTabs.Count
        Dim cesP As New CLDBCommon.cESParams
        cesP.SetText(0, "kk", m_sKk, False, False, Nothing)
        Dim rs As CLDBCommon.IESRecordset = Nothing
        Dim t As XlTable
        Dim sql As String
        For ci = 1 To cr
            t = m_oXlTabs.Item(ci)
            If t.Style = CESEnum_TabStyle.byRow Or t.Style = CESEnum_TabStyle.byCol Then

                sql = "select count(*) from " & t.LocalName & m_sSuf
                rs = Me.m_oDbaLocal.ExecQuery(sql, cesP)
                Using rs
                    ' Using disposes the recordset once the count is read; fields(0) holds the
                    ' count(*) value.
                    ai = rs.fields(0)
                End Using

                ' Only a surplus acts. With 8 local records and a RecNum of 5, insCount = 3 and
                ' InsertRow or AdjustDtRng is called with that count; a zero or negative count
                ' changes nothing.
                insCount = ai - t.RecNum

                '>0: insert
                If insCount > 0 Then
                    '从哪一行或者哪一列后进行行或者列插入
                    Dim a As Integer
                    ' IIf evaluates both branches and returns Object, hence the CType. a is the
                    ' last row for byRow and the last column for byCol.
                    a = CType(IIf(t.Style = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2), Integer)

                    If onlyAdjustFldRange = True Then
                        Me.AdjustDtRng(t.Style, t.SheetId, a, insCount, True)
                    Else
                        '0:代表打开案件时插入操作，此时版本号默认就是0
                        If Not Me.InsertRow(t.Style, t.SheetId, a, insCount, t, 0, True) Then
                            ' A failed InsertRow ends the whole method, so tables later in
                            ' m_oXlTabs get no insert.
                            Exit Sub
                        End If
                        '注意：打开案件如果插入行列的话，不需要重新设置版本号
                    End If
                End If
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' 数值/时间的大类型，不能仅用 VarValue 来区分
    ''' </summary>
    ''' <param name="v"></param>
    ''' <param name="bt"></param>
    ''' <param name="zeroIsNull">为0或'0'时是否为空</param>
    ''' <param name="timeFmt"></param>
    ''' <remarks></remarks>
    Friend Sub Xl_getV(ByRef v As Object, bt As CESEnum_BaseType, Optional ByRef bIsNull As Boolean = False, Optional ByVal zeroIsNull As Boolean = True, Optional timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.cstYYYYMMDD, Optional ignoreChars As String = "")
        ' Values for which IsError is true, and a lone non-breaking space (U+00A0), become ""
        ' first. The type branches run only when bIsNull comes in True and v is neither DBNull nor
        ' Nothing, so callers set bIsNull = True beforehand. The text branch covers every type
        ' other than number and date. It applies PubFunc.IgnoreChar, then for a non-empty value
        ' sets bIsNull to zeroIsNull And v = "0": "abc" gives False, "0" gives zeroIsNull, and ""
        ' leaves True.
        If IsError(v) Then v = ""
        If CType(v, String) = ChrW(&HA0) Then v = ""

        ' 此处不能有空值判断，否则，如果文本型包括日期/数值，这两行的处理将收不到发生作用

        If Not bIsNull OrElse IsDBNull(v) OrElse IsNothing(v) Then
            ' 外部已经判断好，空值不再处理
        ElseIf bt = CESEnum_BaseType.cstBln_Number Then
            ' Numbers are not converted. A non-zero number clears bIsNull, and zero clears it only
            ' when zeroIsNull is False. Non-numeric text keeps its value and leaves bIsNull True.
            If IsNumeric(v) Then
                ' 数值非0即为非空
                If v <> 0 Then
                    bIsNull = False
                ElseIf Not zeroIsNull Then
                    ' 数值0不认为是空，除非设置了空值的含义
                    bIsNull = False
                End If
            End If
        ElseIf bt = CESEnum_BaseType.cstBln_Date Then
            ' 文本型设置上时间格式，录入文本后，是时间类型错误不存储
            ' 年月日很方便，主要是考虑时分秒
            Dim isDate_ As Boolean
            ' Blank or "0" is never a date, and a real date at or below OADate 0 is treated as no
            ' date. A number is converted with F_NumToDate using timeFmt and must come back
            ' non-empty and date-like. Anything that fails ends as v = Nothing with bIsNull True,
            ' for example "abc".
            If Trim(CStr(v)) = "" Or v = "0" Then
                isDate_ = False
            ElseIf IsDate(v) Then
                If CType(v, Date).ToOADate <= 0 Then
                    isDate_ = False
                Else
                    isDate_ = True
                End If
            ElseIf IsNumeric(v) Then
                v = F_NumToDate(v, 0, timeFmt)
                If v IsNot Nothing AndAlso CStr(v).Length > 0 AndAlso IsDate(CType(v, Date)) Then
                    isDate_ = True
                Else
                    isDate_ = False
                End If
            Else
                isDate_ = False
            End If

            If isDate_ Then
                bIsNull = False
            Else
                v = Nothing
                bIsNull = True
            End If
        Else
            ' 文本类型，取值，都是不需要转换的，用文本转成任意型都行
            '   与web界面保持一致，否则不利于bug流转
            PubFunc.IgnoreChar(ignoreChars, v)

            ' 除0/空的以外都是有效的（外键项，字典错误，仍然置入数据，校验或者显示不合要求，录入调整即可）
            If Len(v) > 0 Then bIsNull = zeroIsNull And CStr(v) = "0"
        End If
    End Sub

    ''' <summary>
    ''' Stores the field's cell values in vFld(fldIdxBaseOne) and, when asked, its formulas in
    ''' vFldFormula at the same index. The read range is the field's range, clipped to rngLimit when
    ''' hasMatchRng is set and both are on the same sheet. In batch import each cell is also checked
    ''' against the field's base type.
    ''' </summary>
    Private Sub Xl_getFldValue2Arr_(ByRef f As XlField, ByRef vFld As Object(), ByRef vFldFormula As Object(), fldIdxBaseOne As Integer,
            Optional hasMatchRng As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing, Optional style As CESEnum_TabStyle = CESEnum_TabStyle.cstTsNone,
            Optional getFldFormula As Boolean = False, Optional ByVal inBatchImport As Boolean = False)

        Dim bIsNull As Boolean
        Dim r1 As Integer = f.Rng.r1, c1 As Integer = f.Rng.c1, r2 As Integer = f.Rng.r2, c2 As Integer = f.Rng.c2
        Dim rng_ As XlRng = f.Rng.Clone

        If hasMatchRng Then
            If rng_.sheetIdx = rngLimit.sheetIdx Then
                ' AndAlso binds tighter than OrElse, so this reads RowFill OrElse (RngMatchMerge
                ' AndAlso head field). Rows are clipped to the overlap: field rows 5 to 20 with
                ' limit rows 8 to 30 give rows 8 to 20. With no overlap, the field's own rows
                ' stay.
                If style = CESEnum_TabStyle.cstTsRowFill OrElse _
                  style = CESEnum_TabStyle.cstTsRngMatchMerge AndAlso f.headMark = XlRowsType.cstHeadFld Then
                    If rngLimit.r2 >= rng_.r1 AndAlso rngLimit.r1 <= rng_.r2 Then '判断两行有无重叠
                        r1 = Max(rngLimit.r1, rng_.r1)
                        r2 = Min(rngLimit.r2, rng_.r2)
                    End If
                ElseIf style = CESEnum_TabStyle.cstTsColFill OrElse _
                   style = CESEnum_TabStyle.cstTsRngMatchMerge AndAlso f.headMark = XlRowsType.cstHeadData Then
                    ' Columns are clipped the same way for ColFill or a merged data field.
                    If rngLimit.c2 >= rng_.c1 AndAlso rngLimit.c1 <= rng_.c2 Then '判断两列有无重叠
                        c1 = Max(rngLimit.c1, rng_.c1)
                        c2 = Min(rngLimit.c2, rng_.c2)
                    End If
                ElseIf style = CESEnum_TabStyle.cstTsRngMatchMerge AndAlso f.headMark = XlRowsType.cstHeadCross Then
                    ' Cross fields are clipped on both axes, and only when the two rectangles
                    ' overlap on both.
                    If rngLimit.r2 >= rng_.r1 AndAlso rngLimit.r1 <= rng_.r2 AndAlso rngLimit.c2 >= rng_.c1 AndAlso rngLimit.c1 <= rng_.c2 Then '判断有无重叠
                        r1 = Max(rngLimit.r1, rng_.r1)
                        r2 = Min(rngLimit.r2, rng_.r2)
                        c1 = Max(rngLimit.c1, rng_.c1)
                        c2 = Min(rngLimit.c2, rng_.c2)
                    End If
                End If
                ' rng_ receives r1, c1, r2 and c2 whether or not any of them changed.
                rng_.SetRng(r1, c1, r2, c2, -1)
            End If
        End If

        '-----------------------------------------------
        ' 表中字段值取得
        vFld(fldIdxBaseOne) = GetRngVal_(rng_)

        ' The loops assume the 1-based array from GetRngVal_. bIsNull is reset to True for each
        ' cell so that Xl_getV evaluates it.
        If inBatchImport Then
            For r As Integer = 1 To UBound(vFld(fldIdxBaseOne), 1)
                For c As Integer = 1 To UBound(vFld(fldIdxBaseOne), 2)

                    bIsNull = True
                    Dim v As Object = vFld(fldIdxBaseOne)(r, c)
                    Dim vOriginal As Object = v

                    If f.BaseType = CESEnum_BaseType.cstBln_Number Then
                        Xl_getV(v, f.BaseType, bIsNull, False, f.TimeFmt)
                        ' Xl_getV never converts numbers, so any non-empty, non-numeric text
                        ' raises an error naming the field and the value.
                        If Not v Is Nothing AndAlso Not String.IsNullOrEmpty(CStr(v)) AndAlso Not IsNumeric(v) Then
                            Err.Raise(-1, , ResourceControl.GetErrMsg(ResourceControl.LoadResString("R54954", "@ 列是数字类型，值 @ 无效。"), f.FldName, v))
                        End If
                    ElseIf f.BaseType = CESEnum_BaseType.cstBln_Date Then
                        Xl_getV(v, f.BaseType, bIsNull, False, f.TimeFmt)
                        ' A value that Xl_getV turned into Nothing raises an error unless the
                        ' original was blank, a non-breaking space or "0", which count as empty
                        ' rather than invalid.
                        If v Is Nothing AndAlso Not vOriginal Is Nothing AndAlso Trim(CStr(vOriginal)) <> "" AndAlso CStr(vOriginal) <> ChrW(&HA0) AndAlso CStr(vOriginal) <> "0" Then
                            Err.Raise(-1, , ResourceControl.GetErrMsg(ResourceControl.LoadResString("R54955", "@ 列是时间类型，值 @ 无效。"), f.FldName, vOriginal))
                        End If
                    ElseIf f.BaseType = CESEnum_BaseType.cstBln_String Then
                        Xl_getV(v, f.BaseType, bIsNull, False, f.TimeFmt, f.IgnoreChar)
                        ' Only text values are written back into the array, after ignoreChars is
                        ' applied; number and date cells keep their raw values.
                        vFld(fldIdxBaseOne)(r, c) = v
                    End If

                Next
            Next
        End If
        If getFldFormula Then
            ' Formulas are read for the same clipped range as the values.
            vFldFormula(fldIdxBaseOne) = m_oOperator.GetRngFormula_(rng_.sheetIdx, rng_.r1, rng_.c1, rng_.r2, rng_.c2)
        End If

    End Sub

    ''' <summary>
    ''' 行交叉信息转化为fields，通过指定ID/列名
    ''' </summary>
    ''' <param name="fldIds">意图为检索一部分字段内容，则输入逗号隔开的字段ID
    ''' 【注意】为空，则返回表中所有字段内容，否则检索指定ID的字段</param>
    ''' <param name="fldIdFst">为空检索表格所有列，获取得到真正有值的的第一列，好判断空</param>
    ''' <remarks></remarks>
    Private Function GetCrossFlds_(ByRef t As XlTable, headMark As Integer, ByVal fldIds As String, ByRef fldIdFst As String) As String
        ' Returns the comma list of fldIds whose headMark equals headMark, in the order walked,
        ' and puts the first of them in fldIdFst. When none match, the result is "" and fldIdFst
        ' keeps its incoming value.
        Dim flds() As String = Nothing
        Dim f As XlField
        Dim res As String
        Dim idx As Integer

        Dim fldCount As Integer = t.FieldNum

        ' With fldIds given, only those ids are walked, each looked up as "F" & id. For example,
        ' "3,7,9" with 7 and 9 matching gives "7,9" and sets fldIdFst to "7".
        If Len(fldIds) > 0 Then
            flds = Split(fldIds, ",")
            ' 20150627: 支持字段ID为中文情况，如'交易树'
            fldCount = UBound(flds) + 1
        End If

        res = ""

        For idx = 1 To fldCount
            If IsArray(flds) Then
                ' 数组序号从0开始，字段序号从1开始
                f = t.Item("F" & flds(idx - 1))
            Else
                f = t.Item(idx)
            End If

            With f
                If .headMark = headMark Then
                    If Len(res) > 0 Then
                        res = res & ","
                    Else
                        fldIdFst = CStr(.fldId)
                    End If
                    res = res & CStr(.fldId)
                End If
            End With

        Next

        GetCrossFlds_ = res
    End Function

    ''' <summary>
    ''' 从 XL 取值入本地库表；主要用于调用者对数据进行缓存
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="fldIds">字段ID,当实录数据时，可以指定有限几个特定字段，同时，flds的序号有意义
    ''' fldIds为空时，序号不知，任何字段都可以用，第一个有内容，那里的所有字段按序赋值</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Xl_2_localDb_1(Optional t As XlTable = Nothing, Optional ByVal fldIds As String = "", Optional ByVal inBatchImport As Boolean = False) As Boolean

        ' Writes the current cell values of t's fields into the local table "T" & t.TabId, in the
        ' row whose kk is m_sKk, then lets ComputeFileBase64 fill the attachment fields. t is
        ' required despite its default. Errors raised in batch import propagate; otherwise the
        ' result is True.
        Dim fldIds_ As String()
        Dim fldAllFld As Boolean
        Dim cnt As Integer
        Dim i As Integer

        Dim f As XlField
        Dim v As Object
        Dim vRaw As Object

        Dim bIsNull As Boolean

        ' fldIds items carry the "F" prefix, since the ItemExists checks below match "F" & fldId
        ' against them. They are also passed straight to t.Item.
        If fldIds = "" Then
            ' 所有字段都按数组序号排列，对整体生效；
            fldAllFld = True
            cnt = t.FieldCount
        Else
            fldAllFld = False
            fldIds_ = Split(fldIds, ",")
            cnt = fldIds_.Length
        End If

        ' cnt only acts as a gate. Each selected field that lacks permission and has base type
        ' other is taken off; when none is left, nothing is written and ComputeFileBase64 is not
        ' called. A fldsHasAuth of "*" means every field has permission.
        If m_oFillProp.fldsHasAuth <> "*" Then
            '只有一部分字段具有权限
            For i = 1 To t.FieldNum
                f = t.Item(i)
                If Not PubFunc.ItemExists(f.fldId, m_oFillProp.fldsHasAuth, ",") AndAlso f.BaseType = CESEnum_BaseType.cstBln_other Then
                    '当前字段不具有权限，且为底色
                    If fldAllFld OrElse PubFunc.ItemExists("F" & f.fldId, fldIds, ",") Then
                        cnt -= 1
                    End If
                End If
            Next
        End If

        Dim tName As String = "T" & t.TabId

        Dim cStart As Integer
        If cnt > 0 Then

            cStart = 0
            Dim cs As New CLDBCommon.cESParams

            ' cnt is then reset to the full number of fields to walk.
            If fldAllFld Then
                cnt = t.FieldNum
            Else
                cnt = fldIds_.Length
            End If

            For i = 1 To cnt

                If fldAllFld Then
                    f = t.Item(i)
                Else
                    f = t.Item(fldIds_(i - 1))
                End If

                With f
                    ' Skips the same fields the gate above took off: no permission and base type
                    ' other.
                    If m_oFillProp.fldsHasAuth <> "*" AndAlso Not PubFunc.ItemExists(.fldId, m_oFillProp.fldsHasAuth, ",") Then
                        If f.BaseType = CESEnum_BaseType.cstBln_other Then
                            ' 没有权限的：不同客户端可能有的不一样
                            If fldAllFld OrElse PubFunc.ItemExists("F" & .fldId, fldIds, ",") Then
                                Continue For
                            End If
                        End If
                    End If

                    ' Fields named as the second part of a fldsBase64 pair are left to
                    ' ComputeFileBase64.
                    If FldIsBase64(f.fldId) Then
                        '文件类型独自处理
                        Continue For
                    End If

                    If .Status Then
                        ' asOne reads only the top-left cell, so each field stores a single value.
                        v = GetRngVal_(.Rng, True)
                        vRaw = v

                        bIsNull = True
                        ' bIsNull starts True so that Xl_getV evaluates it. zeroIsNull is False,
                        ' so a numeric zero is kept as a value.
                        Xl_getV(v, .BaseType, bIsNull, False, .TimeFmt, .IgnoreChar)
                        If inBatchImport Then
                            If .BaseType = CESEnum_BaseType.cstBln_Number Then
                                If Not v Is Nothing AndAlso Not String.IsNullOrEmpty(CStr(v)) AndAlso Not IsNumeric(v) Then
                                    Err.Raise(-1, , ResourceControl.GetErrMsg(ResourceControl.LoadResString("R54954", "@ 列是数字类型，值 @ 无效。"), f.FldName, v))
                                End If
                            ElseIf .BaseType = CESEnum_BaseType.cstBln_Date Then
                                If v Is Nothing AndAlso Not vRaw Is Nothing AndAlso Trim(CStr(vRaw)) <> "" AndAlso CStr(vRaw) <> ChrW(&HA0) AndAlso CStr(vRaw) <> "0" Then
                                    Err.Raise(-1, , ResourceControl.GetErrMsg(ResourceControl.LoadResString("R54955", "@ 列是时间类型，值 @ 无效。"), f.FldName, vRaw))
                                End If
                            End If
                        End If

                        ' cStart is the position of the next column in cs, and so also counts the
                        ' columns set so far.
                        DBHelper.SetColObject(cs, "F" & .fldId, v, DbType_(.BaseType), bIsNull, Nothing, False, cStart)

                        cStart += 1
                    End If

                End With

            Next

            ' UpdateTable runs only when at least one column was set, with kk as the row
            ' condition.
            If cStart > 0 Then
                ' 有写入新值
                Dim csVals As New CLDBCommon.cESParams
                csVals.SetText(0, "kk", m_sKk, False, False, Nothing)
                m_oDbaLocal.UpdateTable(tName, cs, csVals, Nothing, Nothing, Nothing)
            End If

            ' Runs even when no column was set, as long as the gate above passed.
            ComputeFileBase64(t, fldIds)
        End If

        Return True

    End Function

    ''' <summary>
    ''' fldsBase64 is a comma list of pairs a:b. Returns True when rtfId equals the b part of any
    ''' pair, so "12:30" marks field 30; pairs without a colon are ignored.
    ''' </summary>
    Private Function FldIsBase64(rtfId As Integer) As Boolean
        Dim strFldsBase64 As String = m_oFillProp.fldsBase64
        If String.IsNullOrEmpty(strFldsBase64) Then
            Return False
        End If
        Return Array.Exists(strFldsBase64.Split(","c), Function(s As String) s.Split(":"c).Length > 1 AndAlso s.Split(":"c)(1).Trim() = rtfId.ToString)
    End Function

    ''' <summary>
    ''' Base64:序号,字段ID:字段ID
    ''' </summary>
    Private Function GetBase64Flds(t As XlTable) As Dictionary(Of Integer, Integer)
        '序号，字段ID
        Dim arrBase64() As String
        Dim dic As New Dictionary(Of Integer, Integer)

        Dim strFldsBase64 As String = m_oFillProp.fldsBase64
        If String.IsNullOrEmpty(strFldsBase64) Then
            Return dic
        End If

        ' Keys are the second part of each pair and values the first part, kept only when the
        ' second-part field belongs to t. A repeated key keeps its first pair. Both parts go
        ' through CInt, so a non-numeric part or a pair without a colon throws.
        arrBase64 = strFldsBase64.Split(",")
        Dim fldItem As String
        Dim fldsTarget As Integer 'b64文本
        Dim fldsSource As Integer 'b64存储文件路径
        For Each fldItem In arrBase64
            fldsTarget = CInt(fldItem.Split(":")(0))
            fldsSource = CInt(fldItem.Split(":")(1))

            Dim f As XlField = m_oXlTabs.GetFld(fldsSource)
            If Not f.Parent Is t Then
                Continue For
            End If
            '一个附件分类可能对应多个图片字段
            If dic.ContainsKey(fldsSource) Then
                Continue For
            End If

            dic.Add(fldsSource, fldsTarget)
        Next

        Return dic
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks>适用于填充和导入</remarks>
    Private Sub ComputeFileBase64(t As XlTable, Optional ByVal fldIds As String = "")
        ' Fills t's base64 text fields, the dictionary keys, from files attached under the field
        ' given as each key's value. The text is stored in the local table, and filled cells are
        ' marked with cstBase64Desc.
        Dim dic As Dictionary(Of Integer, Integer) = GetBase64Flds(t)
        If dic Is Nothing OrElse dic.Count = 0 Then
            Return
        End If

        ' inTrans tells whether a caller already holds a transaction; only a transaction begun
        ' here is committed or rolled back here.
        Dim allowSelfTrans As Boolean = m_oDbaLocal.inTrans
        If Not allowSelfTrans Then
            m_oDbaLocal.BeginTrans()
        End If

        Try

            Dim cstTgtRow As Integer
            Dim cstTgtCol As Integer
            Dim cstSrcRow As Integer
            Dim cstSrcCol As Integer

            Dim fileName As String = "" '缓存最近一次文件路径
            Dim dicFilesInfo As New Dictionary(Of String, String)
            Dim sqlFileInfo As String = "select path from {0} where kk=? and rtfId={1} and r={2} and c={3}"
            Dim cs As New CLDBCommon.cESParams
            Dim csKK As New CLDBCommon.cESParams
            csKK.SetText(0, "kk", m_sKk, False, False, Nothing)
            Dim pic As New ESCasePic
            pic.Connect(g_newConnState, "", "")
            For Each fldBase64Target As Integer In dic.Keys '附件填充字段
                ' With fldIds given, only keys listed as "F" & id are processed.
                If fldIds <> "" AndAlso Not PubFunc.ItemExists("F" & fldBase64Target, fldIds, ",") Then
                    Continue For
                End If

                Dim f As XlField = m_oXlTabs.GetFld(fldBase64Target)
                Dim fileType As Integer = dic(fldBase64Target) '附件分类RtfID fldBase64Source
                Dim fSrc = m_oXlTabs.GetFld(fileType)
                Dim bUpdate As Boolean = False

                If t.Style = CESEnum_TabStyle.cstTsFixed Then
                    ' Fixed tables hold one cell per field. A cell already showing cstBase64Desc
                    ' is skipped. One starting with cstBase64Desc_NeedCompute takes its file path
                    ' from case_pic when the source field is a picture field, else from case_link,
                    ' at the source field's top-left cell.
                    Dim val = GetRngVal_(f.Rng, True)
                    If Not val Is Nothing AndAlso val.ToString = cstBase64Desc Then
                        '已经保存了Base64，不在处理
                        Continue For
                    End If

                    If Not val Is Nothing AndAlso val.ToString.StartsWith(cstBase64Desc_NeedCompute) Then
                        cstSrcRow = fSrc.Rng.r1
                        cstSrcCol = fSrc.Rng.c1
                        val = ""

                        Using dr = m_oDbaLocal.ExecQuery(String.Format(sqlFileInfo, IIf(fSrc.BaseType = CESEnum_BaseType.cstBln_Pic, "case_pic", "case_link"), fileType, cstSrcRow, cstSrcCol), csKK, Nothing)
                            If Not dr.eof Then
                                val = PubFunc.File2Base64(dr.fieldsText("path", ""))
                                bUpdate = True
                            End If
                        End Using
                    End If

                    ' The column is written even when no file was found. It then receives "" for a
                    ' NeedCompute cell, or the cell's current value when neither marker was
                    ' present. The cell is set to cstBase64Desc only when a file was read.
                    cs.Clear()
                    cs.SetText(0, f.LocalName, CStr(val), False, False, Nothing)
                    m_oDbaLocal.UpdateTable(t.LocalName, cs, csKK, Nothing, Nothing, Nothing)

                    '标注base64已完成
                    If bUpdate Then m_oOperator.setRngVal_1(cstBase64Desc, t.SheetId, f.Rng.r1, f.Rng.c1, f.BaseType, False, False, False, False, False)

                ElseIf t.Style = CESEnum_TabStyle.cstTsRowFill OrElse t.Style = CESEnum_TabStyle.cstTsColFill Then
                    ' For row-fill and column-fill tables, only records whose target column starts
                    ' with cstBase64Desc are processed. When there are none, the field is skipped
                    ' without loading file information.
                    Dim strCustomerCodeBase64 = String.Format(" (F{0} like '{1}%') ", fldBase64Target, cstBase64Desc)
                    Dim sqlGetKK As String = String.Format("select rn,F{0} from {1} where kk=? and ({2})", fldBase64Target, t.LocalName, strCustomerCodeBase64)
                    Using dr = m_oDbaLocal.ExecQuery(sqlGetKK, csKK, Nothing)
                        If Not dr.eof Then
                            '预加载客户资料文件路径信息
                            dicFilesInfo = pic.GetLocalFileInfo(m_sKk, fileType)
                        Else
                            Continue For
                        End If

                        While Not dr.eof
                            If t.Style = CESEnum_TabStyle.cstTsRowFill Then
                                ' rn is the record's 1-based position. For RowFill with rn = 3 and
                                ' a source range starting at row 10, the source and target row is
                                ' 12, with columns taken from each field's c1. ColFill swaps rows
                                ' and columns.
                                cstSrcRow = dr.fieldsInt("rn", 0) + fSrc.Rng.r1 - 1
                                cstSrcCol = fSrc.Rng.c1
                                cstTgtRow = cstSrcRow
                                cstTgtCol = f.Rng.c1
                            ElseIf t.Style = CESEnum_TabStyle.cstTsColFill Then
                                cstSrcRow = fSrc.Rng.r1
                                cstSrcCol = dr.fieldsInt("rn", 0) + fSrc.Rng.c1 - 1
                                cstTgtRow = f.Rng.r1
                                cstTgtCol = cstSrcCol
                            End If

                            Dim base64Targe As String = ""
                            ' File information is keyed by sheetId-row-col of the source cell. A
                            ' cell without an entry gets "" in the table, and its sheet cell is
                            ' cleared.
                            Dim tmpKey As String = String.Format("{0}-{1}-{2}", t.SheetId, cstSrcRow, cstSrcCol)
                            If dicFilesInfo.ContainsKey(tmpKey) Then
                                fileName = dicFilesInfo(tmpKey)
                                base64Targe = PubFunc.File2Base64(fileName)
                            End If

                            ' csKK is rebuilt with rn so that the update touches only this record.
                            csKK.Clear()
                            csKK.SetText(0, "kk", m_sKk, False, False, Nothing)
                            csKK.SetInt(1, "rn", dr.fieldsInt("rn", 0), False, Nothing)

                            cs.Clear()
                            cs.SetText(0, f.LocalName, base64Targe, False, False, Nothing)

                            m_oDbaLocal.UpdateTable(t.LocalName, cs, csKK, Nothing, Nothing, Nothing)
                            m_oOperator.setRngVal_1(IIf(base64Targe <> "", cstBase64Desc, ""), t.SheetId, cstTgtRow, cstTgtCol, f.BaseType, False, False, False, False, False)

                            dr.MoveNext()
                        End While
                    End Using

                End If

            Next

            ' Commits only a transaction begun here.
            If Not allowSelfTrans AndAlso m_oDbaLocal.inTrans Then
                m_oDbaLocal.CommitTrans()
            End If

        Catch ex As Exception
            If Not allowSelfTrans AndAlso m_oDbaLocal.inTrans Then
                m_oDbaLocal.RollbackTrans()
            End If
            ' Inside a caller's transaction the error is passed on, so the caller can roll back.
            If allowSelfTrans Then Throw
            ' Otherwise it is reported and not rethrown, so Xl_2_localDb_1 still returns True.
            ErrorControl.EchoError(ex, -1, "ComputeFileBase64", AppInstance.ExcelAppHwnd)
        End Try

    End Sub
End Class
