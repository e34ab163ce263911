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
        ' Any multi-cell result from the operator is indexed from 1 in both dimensions, so v(1, 1)
        ' below is the top-left cell.
        v = m_oOperator.GetRngVal(rng.sheetIdx, rng.r1, rng.c1, rng.r2, rng.c2, ignoreZero, address, asOne)

        If asOne = True Then
            x = v(1, 1)
            GetRngVal_ = x
        Else

            '一行时，不是二维的
            If rng.c1 = rng.c2 Then

                ' The operator can return more rows than the field covers. Only the first
                ' rows-count elements are kept, copied in storage order into a zero-based n x 1
                ' array.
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
                            XlFunc.RngBound(address, _
                                    r, c, r2, c2, "")

                            '一定是一行
                            Dim x2(0 To rng.r2 - rng.r1, 0) As Object

                            Dim j2, i2 As Integer
                            ' Picks the field's column inside the returned block. For example, if
                            ' the address starts at column 3 and the field is in column 5, then j2
                            ' = 3.
                            j2 = rng.c1 - c + 1
                            For i2 = 1 To rng.r2 - rng.r1 + 1
                                x2(i2 - 1, 0) = v(i2, j2)
                            Next

                            GetRngVal_ = x2
                        Catch ex As Exception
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
    ''' Only Num and Bln have their own database types; every other base type is stored as Text.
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

            ' A clone is used so that SetRng does not change the field's own range.
            rng = f.Rng.Clone()
            rng.SetRng(r1, c1, r2, c2)
        Else
            rng = f.Rng
        End If
        ' Zero values are ignored when reading, and empty cells are skipped below.
        objsVal = Me.GetRngVal_(rng, False, True)

        sSql_ = "select top 1 * "
        sSql_ = sSql_ & " from BbFormulaFldValue" & m_sSuf

        Dim cesP_ As CLDBCommon.cESParams
        cesP_ = New CLDBCommon.cESParams

        Dim i, j, i1, i2 As Integer
        i2 = UBound(objsVal, 1)
        i1 = UBound(objsVal, 2)

        For i = 1 To i2
            For j = 1 To i1
                '如果不为空
                If objsVal(i, j) <> "" Then
                    cesP_.SetText(0, "kk", m_sKk, False, False, Nothing)
                    cesP_.SetInt(1, "idx", f.sheetId, False, Nothing)
                    cesP_.SetInt(2, "fldid", f.fldId, False, Nothing)
                    ' Stored positions are absolute sheet coordinates. For example, with r1 = 10,
                    ' the third row (i = 3) is stored as r = 12.
                    cesP_.SetInt(3, "r", i + r1 - 1, False, Nothing)
                    cesP_.SetInt(4, "c", j + c1 - 1, False, Nothing)
                    cesP_.SetText(5, "auditdata", objsVal(i, j), False, False, Nothing)
                End If
            Next
        Next

        dba.ExecSql(sSql_, cesP_, , False)

    End Sub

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

        ' The format is "table$fld1|fld2,table2$fld3". The table part is looked up in m_oTabs, and
        ' its sheet table is keyed "t" plus its Id.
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
        ' The error is recorded in m_err and not raised to the caller.
        AssignErr(m_err, CType(Err.Number, String), Err.Description, "XlCaseBook.GetTriggerBarcodeOnFlds")
    End Sub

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

        ' The format is "tableKey.fld1,fld2|tableKey2.fld3", and the table key is used directly in
        ' m_oXlTabs.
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

        On Error GoTo lErr
        Dim b_() As String, i1 As Boolean
        Dim i As Integer

        '禁用刷新
        Dim drf As Boolean = False
        '禁用事件
        Dim de As Boolean = False
        ' Refresh and events are switched off before writing to cells. They are switched back on
        ' in lExit even after an error.
        drf = Me.DisableRefresh()
        de = Me.DisableEvent()
        '不是打开案件调用的话，先解保护，打开案件调用的话还没保护
        If callByOpenCase = False Then
            ' i1 records whether protection was actually removed, so protection is restored only
            ' in that case.
            i1 = Me.UnProtectBook()
        End If

        b_ = Split(flds, "|")

        Dim t As XlTable = Nothing
        Dim f As String

        For i = 0 To UBound(b_)
            t = m_oXlTabs.Item(Split(b_(i), "$")(0))
            f = Split(b_(i), "$")(1)
            ' If there is no table under the "$" key, candidates are tried in the order "code",
            ' "name", "value", each built from the text before ".". The "value" table is taken
            ' without checking its field list.
            If t Is Nothing Then
                t = m_oXlTabs.Item(Split(b_(i), ".")(0) & "code")
                If ItemExists(f, t.FldsList) = False Then
                    t = m_oXlTabs.Item(Split(b_(i), ".")(0) & "name")
                    If ItemExists(f, t.FldsList) = False Then
                        t = m_oXlTabs.Item(Split(b_(i), ".")(0) & "value")
                    End If
                End If
            End If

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
        ' Resume Next lets every restore step run even if an earlier one fails.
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
            ' Refresh is disabled only when a single sheet is not opened; EnableRefresh runs only
            ' if this call disabled it.
            If Not m_oOperator.IsOneSheetOpened Then
                drf = Me.DisableRefresh()
            End If

            'Start 2012 0216 添加行插入处理
            InsRCOnOpenCase_()
            'End 2012 0216 添加行插入处理

            Dim n_, i As Integer

            n_ = m_oXlTabs.Count
            Dim t As XlTable
            For i = 1 To n_
                ' Tables are taken by their 1-based position, not by key.
                t = m_oXlTabs.Item(CObj(i))

                If t.Style = CESEnum_TabStyle.simple Then
                    Me.ShowData_1_(t, True)
                ElseIf t.Style = CESEnum_TabStyle.cross Then
                    Me.ShowData_match(t, True)
                Else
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
                        Me.ShowData_n_(t, True, , , 1, , 0)
                    End If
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

    ''' <summary>
    ''' Only simple tables are shown here; all other styles are left untouched.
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
                t = m_oXlTabs.Item(CObj(i))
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
    Private Sub InsRCOnOpenCase_(Optional ByVal onlyAdjustFldRange As Boolean = False)
        Dim ci, insCount, ai, cr As Integer
        cr = m_oXlTabs.Count
        Dim cesP As New CLDBCommon.cESParams
        cesP.SetText(0, "kk", m_sKk, False, False, Nothing)
        Dim rs As CLDBCommon.IESRecordset = Nothing
        Dim t As XlTable
        Dim sql As String
        For ci = 1 To cr
            t = m_oXlTabs.Item(CObj(ci))
            ' Only byRow and byCol tables can grow, so only they are counted.
            If t.Style = CESEnum_TabStyle.byRow Or t.Style = CESEnum_TabStyle.byCol Then

                sql = "select count(*) from " & t.LocalName & m_sSuf
                rs = Me.m_oDbaLocal.ExecQuery(sql, cesP)
                Using rs
                    ai = rs.fields(0)
                End Using

                ' For example, with 12 stored records and a template RecNum of 10, two rows (or
                ' columns) are inserted after the table's last row (or column).
                insCount = ai - t.RecNum

                '>0: insert
                If insCount > 0 Then
                    '从哪一行或者哪一列后进行行或者列插入
                    Dim a As Integer
                    a = CType(IIf(t.Style = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2), Integer)

                    ' This mode only shifts field ranges by the same count and leaves the sheet
                    ' unchanged.
                    If onlyAdjustFldRange = True Then
                        Me.AdjustDtRng(t.Style, t.SheetId, a, insCount, True)
                    Else
                        '0:代表打开案件时插入操作，此时版本号默认就是0
                        If Not Me.InsertRow(t.Style, t.SheetId, a, insCount, t, 0, True) Then
                            ' If an insert fails, the remaining tables are not processed.
                            Exit Sub
                        End If
                        '注意：打开案件如果插入行列的话，不需要重新设置版本号
                    End If
                End If
            End If
        Next
    End Sub
#End Region

End Class
