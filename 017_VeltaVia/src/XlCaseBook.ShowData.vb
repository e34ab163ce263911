' Writes stored case values into worksheet cells and keeps the picture, file and link tracking
' tables in step with those cells. ShowData_1_ and ShowSysVarData_1_ read one record of a table's
' columns for the current m_sKk scope and send each enabled field's value to
' m_oOperator.Rule_StdFormula at the field's top-left cell. ShowData_1_ also sends file, picture,
' special and URL fields through Rule_refreshPicOrLink, which rebuilds their tracking rows.
' ShowData_dd_ creates DD entries from workbook structure rows, then binds each DD-flagged field
' to a nearby list field. Rule_refreshPicOrLink_ReOrd moves stored picture or link rows after the
' entries are reordered. Option Compare Text makes string comparisons in this file, such as v <>
' "", case-insensitive.
Option Compare Text

Imports ESCore
Imports CLDBCommon
Imports System.Runtime.InteropServices
Imports ICSharpCode.SharpZipLib.Zip
Imports ESMbCore
Imports WebReferences
Imports System.IO
Imports ESDicClient
Imports Spire.Xls
Imports Spire.Xls.Core
Imports CLESRULE
Imports ESMbCore.MbCompile
Partial Friend Class XlCaseBook
    Inherits XlBook

    '' tmpProp

    '' 功能：将表中数据显示于excel
    Private Sub ShowData_1_(ByRef t As XlTable, Optional callOnOpenCase As Boolean = False, Optional ByVal flds As String = "", Optional ByVal formulaFlds As String = "",
                           Optional ByVal lockFlds As String = "", Optional ByVal fillFldsIsAllSetFormula As Boolean = False,
                            Optional ByVal isNullLock As Boolean = False,
                            Optional ByVal isUnLock As Boolean = False)

        Dim Prop As CLDBCommon.cESParams
        Dim rstRecord As CLDBCommon.IESRecordset = Nothing
        Dim i As Int32
        Dim bModify As Boolean
        Dim bExec1 As Boolean
        Dim f As XlField
        Dim oVal As Object
        Dim sFld As String
        Dim bIsCurFlds As Boolean ''判断控制哪列可以填充公式

        Prop = New CLDBCommon.cESParams
        Prop.SetText(0, cst_xls_OperationName, m_sKk)
        ' A non-empty flds limits the read to those columns; otherwise every column in t.FldsList
        ' is read.
        rstRecord = m_oDbaLocal.SelectTable(cSql_SelectTableName & t.TabId, (IIf(Len(flds) > 0, flds, t.FldsList)), Prop)
        Using rstRecord
            ' An empty result leaves the sheet untouched; otherwise only the current record is
            ' used, and the loop walks its columns, not its rows.
            If rstRecord.eof Then
                Exit Sub
            End If

            For i = 0 To rstRecord.fieldCount - 1
                sFld = rstRecord.fieldName(i)
                ' Columns that map to no field, and fields whose Status is False, are skipped.
                f = t(sFld)
                bModify = Not f Is Nothing
                If bModify Then
                    bModify = f.Status
                End If
                If bModify Then
                    ' When fillFldsIsAllSetFormula is set, only fields named in formulaFlds go on;
                    ' for example, with formulaFlds holding A and B, column C is skipped entirely.
                    bIsCurFlds = InList_(sFld, formulaFlds, cstSplit)
                    If Not bIsCurFlds AndAlso fillFldsIsAllSetFormula Then  ''只有在计算公式给 SheetReadonly 单元格赋值时 if 才有效
                        Continue For
                    End If
                    bExec1 = False
                    ' An empty lockFlds leaves bExec1 False for every field before the rule below.
                    If Len(lockFlds) > 0 Then
                        bExec1 = InList_(sFld, lockFlds, cstSplit)
                    End If

                    oVal = rstRecord.fields(i)

                    ' These fields have a tracking row as well as a cell value, so that row is
                    ' refreshed before the value is written.
                    If f.BaseType = CESEnum_BaseType.stdFile OrElse f.BaseType = CESEnum_BaseType.stdPic OrElse f.FldSpecial OrElse f.isUrl Then

                        '先删除已有的图片
                        If f.BaseType = CESEnum_BaseType.stdFile Then
                            ' File fields first clear what is already at the field's range, so the
                            ' old picture is not left under the new one.
                            Rule_clearRng(0, f.Rng, False, True, True)

                        End If

                        ' CStr(oVal) is an expression, so the ByRef v inside Rule_refreshPicOrLink
                        ' cannot change oVal here.
                        Rule_refreshPicOrLink(t, f, CStr(oVal))

                    End If

                    ' When a case is being opened, Nothing values are skipped so the cells keep
                    ' their content; at other times every value is written, Nothing included.
                    If Not IsNothing(oVal) OrElse callOnOpenCase = False Then
                        Dim bFmlUnlock As Boolean
                        ' Formula unlock holds only while opening, and only when locking formulas
                        ' is not combined with the calculation flag that fits the mode:
                        ' CalculationFormula if read-only, CalculationFormulaUpd if not.
                        bFmlUnlock = CBool(IIf(callOnOpenCase AndAlso Not (m_oTmpProp.LockFormula AndAlso IIf(IsReadonly, m_oTmpProp.CalculationFormula, m_oTmpProp.CalculationFormulaUpd)), True, False))
                        Dim bUnlock As Boolean
                        ' Unlocking applies only to fields not named in lockFlds.
                        bUnlock = CBool(IIf(isUnLock AndAlso Not bExec1, 1, 0))
                        ' And binds tighter than Or, so a field with any locType other than
                        ' stdLocNone gets True whatever lockFlds holds; otherwise it needs both a
                        ' lockFlds match and either the opening call or an auto-increment link.
                        bExec1 = (callOnOpenCase Or f.LinkType = Enum_LinkType.AdoAutoIncrement) And bExec1 Or f.locType <> CESEnum_LocType.stdLocNone
                        m_oOperator.Rule_StdFormula(oVal, t.SheetId, f.Rng.r1, f.Rng.c1, f.BaseType, bFmlUnlock,
                                                   bIsCurFlds, bExec1, isNullLock, bUnlock)
                    End If
                End If
            Next
        End Using

    End Sub

    '' 功能：将表中数据显示于excel
    Private Sub ShowSysVarData_1_(ByRef t As XlTable)


        Dim Prop As CLDBCommon.cESParams
        Dim rstRecord As CLDBCommon.IESRecordset = Nothing
        Dim i As Int32
        Dim bModify As Boolean
        Dim f As XlField
        Dim oVal As Object
        Dim sFld As String


        Prop = New CLDBCommon.cESParams
        Prop.SetText(0, cst_xlsp_canme, m_sKk)
        ' Same read as ShowData_1_, but always over the full field list and filtered by the
        ' cst_xlsp_canme parameter.
        rstRecord = m_oDbaLocal.SelectTable(cSql_SelectTableName & t.TabId, (t.FldsList), Prop)

        Using rstRecord
            If rstRecord.eof Then
                Exit Sub
            End If

            For i = 0 To rstRecord.fieldCount - 1
                sFld = rstRecord.fieldName(i)
                f = t(sFld)
                If f Is Nothing Then Continue For
                bModify = f.Status
                ' Only enabled user-defined fields are written, and Nothing values are skipped.
                If bModify AndAlso f.StdType = CESEnum_StdType.stdUserDefine Then
                    oVal = rstRecord.fields(i)
                    If Not IsNothing(oVal) Then
                        ' The flags are fixed here: no formula unlock, not a formula field, bExec1
                        ' True, no null lock, and the tenth argument is left out.
                        m_oOperator.Rule_StdFormula(oVal, t.SheetId, f.Rng.r1, f.Rng.c1, f.BaseType, False, False, True, False)
                    End If
                End If

            Next

        End Using
    End Sub

    Private Sub Rule_refreshPicOrLink(ByRef t As XlTable, ByRef f As XlField, ByRef v As String, Optional ByVal rn As Int32 = 0, Optional ByVal cn As Int32 = 0, Optional ByRef path As String = "")
        Dim r1 As Int32
        Dim c1 As Int32
        Dim s As String
        Dim rstRecord As CLDBCommon.IESRecordset

        ' The target cell starts at the field's top-left and moves by the 1-based rn and cn for
        ' non-simple styles; for byRow with r1 = 5 and rn = 3 the row is 7.
        r1 = f.Rng.r1
        c1 = f.Rng.c1
        If t.Style <> CESEnum_TabStyle.simple Then
            If t.Style = CESEnum_TabStyle.byRow Then
                r1 += rn - 1
            ElseIf t.Style = CESEnum_TabStyle.byCol Then
                c1 += rn - 1
            Else
                r1 += rn - 1
                c1 += cn - 1
            End If

        End If

        ' Special fields use the special table, file fields the file table, and all other fields
        ' the database picture table.
        s = IIf(f.FldSpecial, cstrCstTabCurSpecialPic, IIf(f.BaseType = CESEnum_BaseType.stdFile, cstrCstTabCurFlsPic, cstrCstTabCurDbPic))

        Dim sNotSpecial As String
        If f.FldSpecial Then
            ' For special fields, rows whose Range begins with # are left out of both the lookup
            ' and the delete.
            sNotSpecial = " Left(Range, 1) <> " & cstrQuoteSingle & "#" & cstrQuoteSingle & " AND "
        Else
            sNotSpecial = ""
        End If
        s = "SELECT Path From " & s & " WHERE " & sNotSpecial & "ScopeID= " & cstrQuote & m_sKk & cstrQuote & " AND FieldID= " & f.fldId & ""
        If Not f.FldSpecial Then
            ' Non-special fields only match rows in the modified or pasted state.
            s &= " And (v = " & CInt(cstModifyRecord) & cstOr & "v = " & CInt(cstPasteRecord) & ")"
        End If

        ' The stored path is read before the delete below, so it survives the rewrite.
        rstRecord = m_oDbaLocal.ExecQuery(s)

        Using rstRecord

            '更新原图片
            If f.BaseType = CESEnum_BaseType.stdFile OrElse f.BaseType = CESEnum_BaseType.stdPic Then

                s = "DELETE From " & IIf(f.FldSpecial, cstrCstTabCurSpecialPic, IIf(f.BaseType = CESEnum_BaseType.stdFile, cstrCstTabCurFlsPic, cstrCstTabCurDbPic))
                s &= " WHERE " & sNotSpecial & " ScopeID = " & cstrQuote & m_sKk & cstrQuote
                s &= " AND FieldID = " & f.fldId

                ' Any csrStartRow or csrStartCol tokens in the text are replaced by the computed
                ' cell, ignoring case.
                s = Replace(s, csrStartRow, CStr(r1), 1, -1, CompareMethod.Text)
                s = Replace(s, csrStartCol, CStr(c1), 1, -1, CompareMethod.Text)
                m_oDbaLocal.ExecSql(s)

            End If



            ' When a row was found, it is written back for this sheet and scope, carrying the
            ' first selected column and, for non-special fields, the path.
            If Not rstRecord.eof Then
                If Not f.FldSpecial Then
                    path = rstRecord.fieldsText(cstrName, Nothing)

                End If
                s = "INSERT INTO " & CStr(IIf(f.FldSpecial, cstrCstTabCurSpecialPic, IIf(f.BaseType = CESEnum_BaseType.stdFile, cstrCstTabCurFlsPic, cstrCstTabCurDbPic))) &
                    " (SheetID, ScopeID, FieldID, or1, oc1, Path, hPic) values (" & t.SheetId & " , " & cstrQuote & m_sKk & cstrQuote & " ," _
                    & f.fldId & "," & rstRecord.fields(0)
                If Not f.FldSpecial Then
                    s &= "," & QuoteSqlText_(path) & ")"
                End If

                s = Replace(s, csrStartRow, CStr(r1), 1, -1, CompareMethod.Text)
                s = Replace(s, csrStartCol, CStr(c1), 1, -1, CompareMethod.Text)

                m_oDbaLocal.ExecSql(s)
            Else
                ' With no stored row, a non-special picture field clears v, and a non-empty file
                ' field is inserted at the computed cell with v as both Path and hPic.
                If Not f.FldSpecial Then
                    If f.BaseType = CESEnum_BaseType.stdPic Then
                        v = ""
                    Else
                        If v <> "" Then
                            s = "INSERT INTO " & CStr(IIf(f.FldSpecial, cstrCstTabCurSpecialPic, IIf(f.BaseType = CESEnum_BaseType.stdFile, cstrCstTabCurFlsPic, cstrCstTabCurDbPic))) &
                           " (SheetID, ScopeID, FieldID, or1, oc1, Path, hPic) values (" & t.SheetId & " , " & cstrQuote & m_sKk & cstrQuote & "  ," & f.fldId & "," _
                           & r1 & "," & c1 & "," & QuoteSqlText_(v) & "," & QuoteSqlText_(v) & ")"
                            m_oDbaLocal.ExecSql(s)
                        End If
                    End If
                End If
            End If
        End Using
    End Sub

    Private Shared Function QuoteSqlText_(ByVal value As String) As String
        ' Nothing becomes an empty quoted value; each embedded quote is doubled, so a q b becomes
        ' q a q q b q when q is the quote.
        If value Is Nothing Then value = ""
        Return cstrQuote & value.Replace(cstrQuote, cstrQuote & cstrQuote) & cstrQuote
    End Function

    ''功能：将DD值更新到相应位置
    Private Sub ShowData_dd_(Optional ByVal callOnOpenCase As Boolean = True)
        Dim ParamsRst As cESParams
        ParamsRst = New cESParams
        ParamsRst.SetText(0, cstrTemplate, m_sKk)

        Dim rstRecord As IESRecordset
        Dim S As String
        ' Each structure row with 属性ID 3 in the active workbook creates one DD entry, in order of
        ' value and then field ID.
        S = "SELECT 属性值,字段ID from " & cstrTabStruSheet & "  where 工作簿ID=" & m_oApp.ActiveWorkbook.WorkbookId & " and 属性ID=3 order by 属性值,字段ID"
        rstRecord = m_oDbaLocal.ExecQuery(S, ParamsRst)
        Using rstRecord
            Do While Not rstRecord.eof
                DD_create_(CStr(rstRecord.fields(0)), CType(rstRecord.fields(1), CESEnum_BaseType))

                rstRecord.MoveNext()
            Loop
        End Using
        ' Lists the DD-flagged fields of the current template in this scope whose sheet and field
        ' rows are active, ordered by sheet, table and field.
        S = "SELECT T.SheetID,T.SheetName,S.or1,S.oc1,S.TableID,S.FieldID,S.FieldValue"
        S &= " from " & cstrTmpStruSheet & " S"
        S &= " JOIN " & cstrTabStruSheet & " T on S.SheetID=T.SheetID and T.D_Flag=1 "
        S &= " Join " & cstrTabStruFld & " F on S.FieldID = F.FieldID and F.D_Flag=1 and F.V = " & CInt(cstCurrTmp)
        S &= " Where  T.scopeid=" & cstrQuote & m_sKk & cstrQuote & " and S.D_Flag=1 and S.V=" & CInt(cstCurrTmp)
        S &= " And S.IsDD = 1"    ''DD属性
        S &= " order by S.SheetID,S.TableID,S.FieldID"
        ParamsRst = New cESParams
        rstRecord = m_oDbaLocal.ExecQuery(S, ParamsRst)

        Dim rstTmp As IESRecordset
        S = "SELECT F.FieldID,F.SheetID,F.or1,F.oc1,L.or1,L.oc1,T.SheetName,L.SheetID,F.V"
        S &= " from " & cstrTmpStruLkFld & " F "
        S &= " JOIN " & cstrTmpStruLkTab & " T on F.FieldID=T.FieldID and T.SheetID=F.SheetID and F.or1=T.or1 and F.oc1=T.oc1 and T.scopeid=" & cstrQuote & m_sKk & cstrQuote & " and T.D_Flag=1  and T.V=" & CInt(cstCurrTmp)
        S &= " JOIN " & cstrTabStruFld & " AF on F.FieldID = AF.FieldID and AF.D_Flag = 1 and AF.V = " & CInt(cstCurrTmp)
        ' The list field must sit on the same sheet within 2 rows and 2 columns; for F at (10,4),
        ' L at (12,5) matches but L at (13,4) does not.
        S &= " JOIN " & cstrTmpStruLkFld & " L on L.fieldid = AF.ListFieldId And L.sheetid = F.sheetid and abs(cint(L.or1) - cint(F.or1)) < 3 and abs(cint(L.oc1) - cint(F.oc1)) < 3 "
        S &= " WHERE F.D_Flag=1  and F.V = " & CInt(cstCurrTmp) & " and F.scopeid=" & cstrQuote & m_sKk & cstrQuote & "  "
        ' The five placeholders are filled in order: sheet, row, column, table, field.
        S &= " and F.sheetid=? "
        S &= " and F.or1 = ? and F.oc1 = ? "
        S &= " and F.TableID = ? "
        S &= " and F.FieldID = ?"
        S &= " and L.V = " & CInt(cstCurrTmp)
        S &= " and IsNumeric(L.or1) and IsNumeric(L.oc1) "
        ' The farthest qualifying list field sorts first, and only that first row is used below.
        S &= " order by abs(cint(L.or1) - cint(F.or1)) desc,abs(cint(L.oc1) - cint(F.oc1)) desc"
        Using rstRecord
        While Not rstRecord.eof
            ParamsRst = New cESParams
            ParamsRst.SetNum(0, rstRecord.fields("SheetID"))
            ParamsRst.SetNum(1, rstRecord.fields("or1"))
            ParamsRst.SetNum(2, rstRecord.fields("oc1"))
            ParamsRst.SetNum(3, rstRecord.fields("TableID"))
            ParamsRst.SetNum(4, rstRecord.fields("FieldID"))
            rstTmp = m_oDbaLocal.ExecQuery(S, ParamsRst)
            Using rstTmp
                If Not rstTmp.eof Then
                    ' Binding happens only when the stored value is non-empty and the matched
                    ' row's V is 0.
                    If CStr(rstRecord.fields("FieldValue")).ToString.Length > 0 And CInt(rstTmp.fields("V")) = 0 Then
                        DD_bindToFld_(CInt(rstTmp.fields(9)), CInt(rstTmp.fields("or1")), CInt(rstTmp.fields("oc1")), CInt(rstTmp.fields("SheetID")), CStr(rstRecord.fields("FieldValue")), rstTmp.fields("v") <> 0, callOnOpenCase)
                    End If
                End If
            End Using
            rstRecord.MoveNext()
        End While
        End Using
    End Sub

    Private Const cstBase64Desc As String = "Base64Code"

    Private Sub Rule_refreshPicOrLink_ReOrd(ByVal t As XlTable, ByVal f As XlField, ByVal arrVals As Object(,), ByVal startRn As Integer)
        Dim sql As String, rowId As Integer, rnReOrd As Integer, cnReOrd As Integer, strPosition As String
        Dim tabName As String, ds As CLDBCommon.IESRecordset, Rids As New Dictionary(Of String, String)
        Dim p As New CLDBCommon.cESParams
        p.SetText(0, "kk", m_sKk)
        ' Picture fields use case_pic; all others use case_link.
        tabName = IIf(f.BaseType = CESEnum_BaseType.fpic, "case_pic", "case_link")
        sql = "select  _ROWID_ as rowId,r,c,path from  " & tabName & " where kk = ? and rtfId = " & f.fldId & " "
        ds = m_oDbaLocal.ExecQuery(sql, p)

        ' The position map is built before any update, so later lookups still see the old
        ' positions after earlier rows have moved. A duplicate r_c pair makes Add throw, and the
        ' reader is closed all the same.
        Try
            While Not ds.eof
                Rids.Add(ds.fields("r") & "_" & ds.fields("c"), ds.fields("rowId"))
                ds.MoveNext()
            End While
        Finally
            ds.Close()
        End Try
        ' arrVals(0, i) holds the old 1-based record number of the entry now in position i.
        For i As Integer = 0 To UBound(arrVals, 2)
            rnReOrd = f.Rng.r1
            cnReOrd = f.Rng.c1
            rowId = arrVals(0, i)
            strPosition = ""
            ' For arow with r1 = 3, i = 0 and rowId = 4, the row stored at 6_c1 moves to row 3;
            ' tcol works the same way on columns.
            If t.Style = CESEnum_TabStyle.arow Then
                rnReOrd = rnReOrd + i
                strPosition = f.Rng.r1 + rowId - 1 & "_" & cnReOrd
            ElseIf t.Style = CESEnum_TabStyle.tcol Then
                cnReOrd = cnReOrd + i
                strPosition = rnReOrd & "_" & f.Rng.c1 + rowId - 1
            End If

            ' Other styles leave the key empty, and no key is empty because each holds an
            ' underscore, so nothing is updated; matched rows are also marked with state 1.
            If Rids.ContainsKey(strPosition) Then
                sql = "update " & tabName & " set r=" & rnReOrd & " ,c=" & cnReOrd & ", state=1 where kk=? and rtfId=" & f.fldId & " and rowId = " & Rids(strPosition)
                m_oDbaLocal.ExecSql(sql, p)
            End If
        Next
    End Sub
End Class
