Option Compare Text

Imports CLDBCommon

Partial Friend Class XlCaseBook
    Inherits XlBook

    Private Sub DD_create_(ByVal cboName As String, ByVal baseType As CESEnum_BaseType)
        Dim params As cESParams
        Dim updParams As cESParams
        Dim moreThanOneRecord As Boolean = True
        Dim iIndex As Integer
        Dim iCount As Integer = 0
        Dim hasDateValue As Boolean = False
        Dim rs As IESRecordset = Nothing
        Dim iRow As Integer
        Dim str As String
        Dim sCboStr As String
        Dim arrCboStr As Array
        Dim sEdtFmlStr As String

        params = New cESParams
        params.SetText(0, "@kk", m_sKk)
        params.SetText(1, "@dict_name", cboName)
        rs = m_oDbaLocal.SelectTable("dict", "opt_val", params)
        Using rs
            With rs
                sCboStr = "1:"
                ' The loop stops at the first option holding the more-text marker or pushing the
                ' inline text past 255 (by LenReal). Either case switches to a list on the
                ' dictionary sheet.
                Do While Not .eof And moreThanOneRecord
                    str = .fields(0)
                    If Len(str) > 0 Then
                        If InStr(str, TbSys_QxDict.m_sMoreTxtOpt) > 0 Then
                            moreThanOneRecord = False
                        Else
                            sCboStr = sCboStr & TBSys_CBO_SPLIT & str
                            If ModUIFunc.LenReal(sCboStr) > 255 Then
                                moreThanOneRecord = False
                            End If
                        End If
                        ' The date check is skipped for the record that ended the inline list.
                        If moreThanOneRecord Then
                            If Not hasDateValue Then
                                If baseType = CESEnum_BaseType.Int16Fld Or baseType = CESEnum_BaseType.Int32Fld Then
                                    If IsDate(str) Then
                                        hasDateValue = True
                                    ElseIf IsNumeric(str) Then
                                        ' A number with a leading zero, e.g. "007" (CDbl gives 7 >
                                        ' 0), counts like a date and earns the blank prefix below.
                                        If CDbl(str) > 0 And Left(str, 1) = "0" Then
                                            hasDateValue = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    .MoveNext()
                Loop
                If moreThanOneRecord Then
                    If hasDateValue Then
                        sCboStr = Constants.cBlank & sCboStr
                    End If
                Else
                    arrCboStr = Nothing
                    ' Array rows run 1 to rowCount+1. Row 1 stays blank, values start at row 2,
                    ' and rows for empty values stay unset at the end.
                    arrCboStr = ArrayInstance.ArrDeclareWithLow(1, .rowCount + 1, 1, 1)
                    arrCboStr(1, 1) = ModEnv.CONST_BLANK
                    ' This rereads every record from the start, not just those after the one that
                    ' stopped the inline list.
                    .MoveFirst()
                    iRow = 1
                    For iIndex = 1 To .rowCount
                        str = .fields(0)
                        If Len(str) > 0 Then
                            iRow = iRow + 1
                            If baseType = CESEnum_BaseType.Int16Fld Or baseType = CESEnum_BaseType.Int32Fld Then
                                ' For integer fields, values that are numeric or dates get
                                ' DeClareStrFirstChr1 in front.
                                If IsNumeric(str) Or IsDate(str) Then str = DeClareStrFirstChr1 & str
                            End If
                            arrCboStr(iRow, 1) = str
                        End If
                        .MoveNext()
                    Next
                    ' CreateDictSheetBook fills sCboStr and iCount. A "*" prefix marks a
                    ' sheet-based list.
                    sCboStr = ""
                    sEdtFmlStr = String.Empty
                    If m_oOperator.CreateDictSheetBook(m_iDDSheetIndex, m_iDDSheetMaxCol, m_hNames,
                                cboName, arrCboStr, sCboStr, iCount, sEdtFmlStr) Then
                        sCboStr = "*" & sCboStr
                    ElseIf sEdtFmlStr.Length > 0 Then
                        ' Failure without a message leaves sCboStr empty, and that empty text is
                        ' still saved below.
                        Err.Raise(-1, , sEdtFmlStr)
                    End If
                End If
            End With
        End Using
        ' This runs for both inline and sheet lists. params from the select supply @kk and
        ' @dict_name for the where clause.
        updParams = New cESParams
        updParams.SetText(0, "@opt_val", sCboStr)
        updParams.SetInt(1, "@iCount", iCount)
        m_oDbaLocal.UpdateTable("Update dict set opt_val=@opt_val,list_num=@iCount" &
                " where kk=@kk and dict_name=@dict_name", updParams, params)
    End Sub

    Private Sub DD_bindToFld_(ByVal rttId As Integer, ByVal rtfId As Integer, ByVal rn As Integer,
                              ByVal cn As Integer, ByVal nameOnSheet As String, ByVal canEdit As Boolean,
                              Optional ByVal callOnOpenCase As Boolean = True)
        Dim tabObj As XlTable
        Dim fldObj As XlField
        Dim r1 As Integer, r2 As Integer
        Dim c1 As Integer, c2 As Integer
        Dim rng As XlRng
        Dim hasTriggerRule As Boolean

        ' If no table matches "S" & rttId, the field is looked up by rtfId alone. If that also
        ' fails, nothing is bound.
        tabObj = m_oXlTabs.Item("S" & CStr(rttId))
        If tabObj Is Nothing Then
            fldObj = m_oXlTabs.GetFld(rtfId)
            If fldObj Is Nothing Then Exit Sub
            tabObj = CType(fldObj.Parent, XlTable)
        Else
            fldObj = tabObj("F" & CStr(rtfId))
        End If
        If fldObj.StdType = CESEnum_StdType.DateType Then fldObj.ShowFillDate = canEdit
        rng = fldObj.Rng
        ' In byCol tables cn offsets rows and rn offsets columns, the reverse of other styles. rn
        ' or cn is 1-based, and 0 keeps the whole span. Example: rng.r1 = 10, cn = 3 gives row 12.
        If tabObj.Style = CESEnum_TabStyle.byCol Then
            r1 = IIf(cn > 0, rng.r1 + cn - 1, rng.r1)
            r2 = IIf(cn > 0, rng.r1 + cn - 1, rng.r2)
            c1 = IIf(rn > 0, rng.c1 + rn - 1, rng.c1)
            c2 = IIf(rn > 0, rng.c1 + rn - 1, rng.c2)
        Else
            r1 = IIf(rn > 0, rng.r1 + rn - 1, rng.r1)
            r2 = IIf(rn > 0, rng.r1 + rn - 1, rng.r2)
            c1 = IIf(cn > 0, rng.c1 + cn - 1, rng.c1)
            c2 = IIf(cn > 0, rng.c1 + cn - 1, rng.c2)
        End If
        rng = Nothing
        m_oOperator.FldClientBindCellsOnCase(fldObj.sheetId, r1, r2, c1, c2, nameOnSheet, canEdit,
                    (tabObj.Style = CESEnum_TabStyle.simple Or rn > 0 Or cn > 0),
                    callOnOpenCase,
                    hasTriggerRule,
                    fldObj.LinkType <> Enum_LinkType.LinkToSys,
                    TmpProp.CheckValid)
        ' Rules are appended only when hasTriggerRule is true and the field has rule text.
        If hasTriggerRule And Len(fldObj.triggerRule) > 0 Then
            m_oRuleAgent.AppendRules(fldObj.triggerRule)
        End If
    End Sub

    Private Sub CanDeleteRC(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer,
                    ByVal base As Integer, ByVal num As Integer)
        Dim tabObj As XlTable
        Dim sRtn As String
        Dim iTab As Integer
        Dim base2 As Integer
        Dim iFld As Integer
        Dim rng As XlRng

        sRtn = ""
        base2 = base
        ' num becomes the last affected index, e.g. base 5, num 3 gives 7.
        num = base2 + num - 1
        For iTab = 1 To m_oXlTabs.Count
            tabObj = m_oXlTabs.Item(iTab)
            If tabObj.SheetId = sheetId Then
                ' Deleting rows is checked only against byCol tables, and deleting columns only
                ' against byRow tables. Other styles are not checked.
                If tabObj.Style = IIf(rcFlag = CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol, CESEnum_TabStyle.byRow) Then
                    If tabObj.FieldNum > 0 Then
                        For iFld = 1 To tabObj.FieldNum
                            rng = tabObj(iFld).Rng
                            If rcFlag = CESEnum_TabStyle.byRow Then
                                ' Raises 28620 when a field's span covers the first or last
                                ' deleted row.
                                If (rng.r1 <= base2 And rng.r2 >= base2) Or (rng.r1 <= num And rng.r2 >= num) Then
                                    ErrorControl.RaiseError(28620, "", tabObj.TabName)
                                End If
                            Else
                                If (rng.c1 <= base2 And rng.c2 >= base2) Or (rng.c1 <= num And rng.c2 >= num) Then
                                    ErrorControl.RaiseError(28621, "", tabObj.TabName)
                                End If
                            End If
                        Next
                        If sRtn <> "" Then
                            Err.Raise(-1, , sRtn)
                        End If
                    End If
                End If
            End If
            tabObj = Nothing
        Next
    End Sub

    Private Sub RcInfo(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal base As Integer,
                               ByRef rc1 As Integer, ByRef rc2 As Integer)
        Dim tabObj As XlTable
        Dim bHasChecked As Boolean
        Dim iTab As Integer
        Dim tmp1 As Integer, tmp2 As Integer

        For iTab = 1 To m_oXlTabs.Count
            bHasChecked = False
            tabObj = m_oXlTabs.Item(iTab)
            ' Only byRow and byCol tables span both ways. A cross table matches on either flag.
            If tabObj.SheetId = sheetId And (tabObj.Style = rcFlag Or tabObj.Style = CESEnum_TabStyle.cross) Then
                If rcFlag = CESEnum_TabStyle.byRow Then
                    If tabObj.Rng.r1 <= base And tabObj.Rng.r2 >= base Then bHasChecked = True
                Else
                    If tabObj.Rng.c1 <= base And tabObj.Rng.c2 >= base Then bHasChecked = True
                End If
            End If
            If bHasChecked Then
                If tabObj.Style = CESEnum_TabStyle.byRow Then
                    tmp1 = tabObj.Rng.r1
                    tmp2 = tabObj.Rng.r2
                ElseIf tabObj.Style = CESEnum_TabStyle.byCol Then
                    tmp1 = tabObj.Rng.c1
                    tmp2 = tabObj.Rng.c2
                Else
                    If rcFlag = CESEnum_TabStyle.byRow Then
                        tmp1 = tabObj.Rng.r1
                        tmp2 = tabObj.Rng.r2
                    Else
                        tmp1 = tabObj.Rng.c1
                        tmp2 = tabObj.Rng.c2
                    End If
                End If
            End If
            ' rc1 keeps the largest start and rc2 the smallest end, so the result narrows to the
            ' overlap. A 0 in rc1 or rc2 counts as unset.
            If rc1 = 0 Or rc1 < tmp1 Then rc1 = tmp1
            If rc2 = 0 Or rc2 > tmp2 Then rc2 = tmp2
            tabObj = Nothing
        Next
    End Sub

End Class
