' Grows list tables by inserting rows or columns, and keeps each cell's property hashtable in step
' with stored and changed values. ExpandTableByList calls expandForm once per list item.
' expandForm passes the template XML through cRuleAgent.ExpandTableForWeb, reloads the result and
' then shifts the moArrV cell arrays by the inserted count. Merged fields are cleared through
' SetMergeFields before that expansion and handled again after it. SetCellCurValue and
' ApplyChangedProps write change flags and current values into the cell hashtables.
' SaveKeyFieldPos and SaveKeyFieldPosValid record a field's row and column in titbFormOrderFields
' through the shared Y2SSopIHnn accessor.
Option Strict Off
Option Explicit On

Imports System.Math
Imports ESCal10.zvbExcelLib
Imports ESCal10
Imports ESCommon.ESPubOZOLib
Imports ESCal10.zTableProc
Imports ESLogEx6
Imports CLDBCommon

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

    ''' <summary>
    ''' Database accessor shared by the key-field position methods and the titbCalcValue lookup in
    ''' SetCellCurValue.
    ''' </summary>
    Private Y2SSopIHnn As CLDBCommon.IDBAccessor
    ''' <summary>
    ''' Set to True at the start of every expandForm call.
    ''' </summary>
    Private eZcSRqCkxX As Boolean

    ''' <summary>
    ''' Looks up the form field whose Key is sgWSKCfx6A.kk and whose F5 is sKey, and stores a
    ''' derived property name on the cell. It then writes the cell's row and column back to the same
    ''' record.
    ''' </summary>
    Private Sub SaveKeyFieldPos(ByRef oProp_ _
        As System.Collections.Hashtable, ByVal sKey As String,
        ByVal nRowNum As Integer, ByVal nColNum As Integer)

        ' The same Key/F5 criteria are reused as the match condition for the UpdateTable call at
        ' the end, so the read and the write hit the same rows.
        Dim cmdTmp As New CLDBCommon.cESParams
        ' sKeyFromLeftRightField
        cmdTmp.SetText(0, "Key",
            sgWSKCfx6A.kk, False, False, Nothing)
        cmdTmp.SetText(1, "F5",
            sKey, False, False, Nothing)
        Dim rs As CLDBCommon.IESRecordset = Me.Y2SSopIHnn.SelectTable(
            "titbFormOrderFields", "F2", cmdTmp, Nothing, Nothing, Nothing)
        Using rs
            ' With no matching field the method returns before the update, so no position is saved
            ' either.
            If rs.eof Then
                Return
            End If
            Dim sKeyFromLeftRightField As String =
                rs.fields("F2", "")
            ' Keeps only the text after the last "!", for example "Sheet1!Amount" becomes
            ' "Amount". When there is no "!", InStrRev gives 0 and Mid starts at 1, so the whole
            ' string is kept.
            sKeyFromLeftRightField =
                Mid(sKeyFromLeftRightField, InStrRev(sKeyFromLeftRightField, "!") + 1)
            ' Continuing the example, the stored property name becomes "Prop_Amount".
            sKeyFromLeftRightField = "Prop_" + sKeyFromLeftRightField
            PubWeb.appendProp(oProp_, "sKeyFromLeftRightField",
                sKeyFromLeftRightField)
        End Using

        Dim cmd As New CLDBCommon.cESParams()
        cmd.SetInt(0, "RowNum", nRowNum, False, Nothing)
        cmd.SetInt(1, "ColNum", nColNum, False, Nothing)

        Me.Y2SSopIHnn.UpdateTable(
            "titbFormOrderFields", cmd, cmdTmp, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Variant of SaveKeyFieldPos that also reads F7 as a custom validation value and stores it on
    ''' the cell next to the key field name.
    ''' </summary>
    Private Sub SaveKeyFieldPosValid(ByRef oProp_ _
        As System.Collections.Hashtable, ByVal sKey As String,
        ByVal nRowNum As Integer, ByVal nColNum As Integer)
        Dim cmdTmp As New CLDBCommon.cESParams
        ' sKeyFromLeftRightField
        cmdTmp.SetText(0, "Key",
            sgWSKCfx6A.kk, False, False, Nothing)
        cmdTmp.SetText(1, "F5",
            sKey, False, False, Nothing)
        Dim sKeyFromLeftRightField As String = ""
        Dim CustomValid As String = ""
        Dim rs As CLDBCommon.IESRecordset = Me.Y2SSopIHnn.SelectTable(
            "titbFormOrderFields", "F2,F7", cmdTmp, Nothing, Nothing, Nothing)
        Using rs
            If rs.eof Then
                Return
            End If
            sKeyFromLeftRightField =
                rs.fields("F2", "")

            ' F2 is turned into a "Prop_" name only when it has no "bcontainer" (compared in lower
            ' case) and F7 is non-empty. Otherwise the raw F2 text is kept.
            If InStr(sKeyFromLeftRightField.ToLower, "bcontainer") <= 0 AndAlso
                rs.fields("F7", "") <> "" Then
                sKeyFromLeftRightField =
                    Mid(sKeyFromLeftRightField, InStrRev(sKeyFromLeftRightField, "!") + 1)
                sKeyFromLeftRightField = "Prop_" + sKeyFromLeftRightField
            End If

            CustomValid =
                rs.fields("F7", "")
        End Using

        ' When F7 is empty, CustomValid falls back to sKeyFromLeftRightField. Since the prefixing
        ' above needs a non-empty F7, that fallback is always the unmodified F2 text.
        CustomValid = IIf(CustomValid = "", sKeyFromLeftRightField, CustomValid)
        PubWeb.appendProp(oProp_, "sKeyFromLeftRightField",
            sKeyFromLeftRightField)
        PubWeb.appendProp(oProp_, "CustomValid",
        CustomValid)

        Dim cmd As New CLDBCommon.cESParams()
        cmd.SetInt(0, "RowNum", nRowNum, False, Nothing)
        cmd.SetInt(1, "ColNum", nColNum, False, Nothing)

        Me.Y2SSopIHnn.UpdateTable(
            "titbFormOrderFields", cmd, cmdTmp, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Normalises a cell's current value, decides whether it changed, optionally checks it against
    ''' titbCalcValue, and stores the formatted result. The value goes both into oProp_("sCurValue")
    ''' and back through the ByRef sCurValue.
    ''' </summary>
    Private Sub SetCellCurValue(ByRef oProp_ _
    As System.Collections.Hashtable, ByRef sCurValue As String, ByVal oFld As xlField, ByVal bNeedCheckChanged As Boolean _
    , ByVal nRowNum As Integer, ByVal nColstart As Integer, ByVal nColEnd As Integer _
   , ByRef bChanged As Boolean _
   , Optional ByVal bPersistanceToTable As Boolean = False, Optional ByVal TsId As Integer = 0, Optional ByVal CustomCalcType As String = "")

        ' Cells that carry "iCalcX" or "iCalcProc" are left completely untouched, including
        ' bChanged and sCurValue.
        If Not oProp_.ContainsKey("iCalcX") Then
            If Not oProp_.ContainsKey("iCalcProc") Then
                If sCurValue Is Nothing Then
                    sCurValue = ""
                End If

                bChanged = False

                ' An empty incoming value can be replaced by the pending "bChanged" property that
                ' ApplyChangedProps writes. Otherwise the value counts as changed when it differs
                ' from the "sCurValue" stored by the previous call.
                If bNeedCheckChanged AndAlso PDhlS9vpIj() AndAlso sCurValue = "" _
               AndAlso PubWeb.getProp(oProp_, "bChanged", "").ToString() <> "" Then
                    sCurValue = PubWeb.getProp(oProp_, "bChanged", "").ToString()
                    bChanged = True
                ElseIf sCurValue.ToString() <> PubWeb.getProp(oProp_, "sCurValue", "").ToString() Then
                    bChanged = True

                End If
                ' Only for persisted values with no TsId. KeyName, CustomCalcType and CurValue are
                ' passed as query parameters. When the first field of the first row returned is 0,
                ' the value is cleared and flagged as changed.
                If bPersistanceToTable AndAlso TsId = 0 AndAlso Not String.IsNullOrEmpty(sCurValue) Then
                    Dim cmdTmp As New CLDBCommon.cESParams
                    Dim rs As CLDBCommon.IESRecordset
                    Dim fCmd As String = ""
                    fCmd = "Select * From titbCalcValue with (index(PK_titbCalcValue)) where KeyName="
                    fCmd += "@KeyName"
                    cmdTmp.SetText(0, "KeyName",
                        sgWSKCfx6A.kk, False, False, Nothing)
                    cmdTmp.SetText(1, "CustomCalcType",
                        CustomCalcType, False, False, Nothing)
                    cmdTmp.SetText(2, "CurValue",
                        sCurValue, False, False, Nothing)
                    Dim oValues() As String =
                        {fCmd, "", "", "", "@CustomCalcType", "", "@CurValue", ""}
                    fCmd = String.Concat(oValues)
                    rs = Me.Y2SSopIHnn.ExecQuery(fCmd, cmdTmp, Nothing)
                    Using rs
                        If Not rs.eof Then
                            If rs.fields(0, 0) = 0 Then
                                sCurValue = ""
                                bChanged = True
                            End If
                        End If
                    End Using
                End If
                If bChanged Then

                    ' A changed value triggers the dependent-cell search on moCalculator unless
                    ' change checking is on and r9XllPG1tA() is false. Found cells go into
                    ' mhFormulaCells.
                    If Not bNeedCheckChanged OrElse r9XllPG1tA() Then
                        ' The row is passed as nRowNum + 1, together with the column span
                        ' nColstart to nColEnd.
                        moCalculator.getNeedCalCellsByParam(nRowNum + 1,
                          nColstart, nColEnd, mhFormulaCells)
                    End If


                End If
                Dim st As String = sCurValue
                Dim BaseType As Integer
                BaseType = oFld.BaseType
                ' Empty values and checkbox or radio fields are stored unformatted.
                If Not st Is Nothing AndAlso st.Length > 0 Then
                    If BaseType <> CESEnum_colType.clnumCheckBox AndAlso
                        BaseType <> CESEnum_colType.clnumRadio Then
                        ' Date-time text with a time part has a midnight time suffix removed. A
                        ' numeric date-time string is converted through PubWeb.numToDate, and a
                        ' numeric float string is reformatted through Format.
                        If BaseType = CESEnum_colType.clnumDateTime AndAlso st.IndexOf(" ") <> -1 Then
                            st = st.Replace(" 00:00:00", "")
                        End If

                        If BaseType = CESEnum_colType.clnumDateTime AndAlso IsNumeric(st) Then
                            st = PubWeb.numToDate(CDbl(st))
                        ElseIf BaseType = CESEnum_colType.clnumFloat AndAlso IsNumeric(st) Then
                            st = Format(CDbl(st), "")
                        End If
                    End If
                End If

                oProp_("sCurValue") = st
                sCurValue = st

            End If
        End If
    End Sub

    ''' <summary>
    ''' For each child of oTs that has both propDef and propRs, it copies change information from
    ''' propRs into every cell hashtable in the range that propDef describes.
    ''' </summary>
    Private Sub ApplyChangedProps(ByVal oTs As System.Xml.XmlElement)
        If oTs Is Nothing Then Return

        Dim iRowStart As Integer
        Dim iRowEnd As Integer
        Dim iSheet As Integer
        Dim iRow As Integer
        Dim iCol As Integer
        Dim oProp_ As Hashtable
        Dim oPropRs As System.Xml.XmlElement
        Dim oPropTs As System.Xml.XmlElement
        Dim oPropDef As System.Xml.XmlElement
        Dim iColStart As Integer
        Dim iColEnd As Integer

        For Each oPropTs In oTs.ChildNodes
            oPropDef = DirectCast(oPropTs.SelectSingleNode("propDef"), System.Xml.XmlElement)
            If oPropDef Is Nothing Then Continue For
            oPropRs = DirectCast(oPropTs.SelectSingleNode("propRs"), System.Xml.XmlElement)
            If oPropRs Is Nothing Then Continue For

            ' The outer loop runs over the rowStart..rowEnd attributes and the inner loop over
            ' colStart..colEnd. sheetStart is made zero-based to index moArrV.
            iColStart = oPropDef.GetAttribute("rowStart")
            iColEnd = oPropDef.GetAttribute("rowEnd")
            iRowStart = oPropDef.GetAttribute("colStart")
            iRowEnd = oPropDef.GetAttribute("colEnd")
            iSheet = oPropDef.GetAttribute("sheetStart") - 1
            For iRow = iColStart To iColEnd
                For iCol = iRowStart To iRowEnd
                    oProp_ = moArrV(iSheet)(iRow)(iCol)

                    ' valChanged is compared as a number under Option Strict Off. Only a positive
                    ' value writes bChanged, the combo lists and valChanged.
                    If oPropRs.GetAttribute("valChanged") > 0 Then
                        PubWeb.appendProp(oProp_, "bChanged", oPropRs.GetAttribute("valueChanged"))
                        If oPropRs.GetAttribute("vChangedType") = "clnumCombox" Then
                            PubWeb.appendProp(oProp_, "sList", oPropRs.GetAttribute("sList"))
                            PubWeb.appendProp(oProp_, "slistText", oPropRs.GetAttribute("slistText"))
                            PubWeb.appendProp(oProp_, "slistHide", oPropRs.GetAttribute("slistHide"))
                        End If
                        PubWeb.appendProp(oProp_, "valChanged", oPropRs.GetAttribute("vChangedType"))
                    End If

                Next 'icol
            Next 'irow

        Next

    End Sub

    ''' <summary>
    ''' Expands oTab at each position listed in sExpandList, reports the total rows or columns added
    ''' through nExpandCount, and then clears traced and merged values in merged fields below each
    ''' position.
    ''' </summary>
    Friend Sub ExpandTableByList(ByRef oTab As xlTable, ByVal sExpandList As String, ByRef nExpandCount As Integer)
        Dim arrItems() As String = Split(sExpandList, "")
        Dim nFirstPos As Long, nLastPos As Long
        Dim i As Integer
        Dim nItem As Long, nTotal As Long, nRc As Long, nCount As Long, nItemMax As Long, nPos As Long
        Dim nUpper As Integer = UBound(arrItems)
        Dim oTNode As System.Xml.XmlElement = DirectCast(moTsNode.SelectSingleNode("" & CStr(oTab.tabId) & ""), System.Xml.XmlElement)
        nTotal = 0
        Dim nRecEnd As Long, nPosCur As Long
        Dim oFld As xlField
        Dim oRng As xlRng
        For i = 0 To nUpper
            ' Each list item holds a one-based position within the table and a count to insert
            ' there.
            nPos = CLng(Split(arrItems(i), "")(0))
            nCount = CLng(Split(arrItems(i), "")(1))
            ' The absolute row or column is the table's first row (row lists) or first column
            ' (otherwise) plus the position minus 1. For example, r1 = 5 and nPos = 3 give 7.
            nRc = IIf(oTab.Style = CESEnum_TabStyle.tsRowList, oTab.rng.r1, oTab.rng.c1) + nPos - 1
            expandForm(CStr(IIf(oTab.Style = CESEnum_TabStyle.tsRowList, "", "")), CInt(nCount), CInt(nRc), oTNode, False, False)
            nTotal = nTotal + nCount
        Next
        ' A list whose counts total zero leaves MaxRn and the merged fields unchanged.
        nExpandCount = CInt(nTotal)
        If nTotal = 0 Then
            Return
        End If
        oTab.MaxRn = CInt(oTab.MaxRn + nTotal)
        nPosCur = CLng(Split(arrItems(0), "")(0))
        nItemMax = nUpper
        nLastPos = CLng(Split(arrItems(nUpper), "")(0))
        nFirstPos = 0
        For nItem = 0 To nItemMax
            nPosCur = CLng(Split(arrItems(CInt(nItem)), "")(0))
            ' The clearing span per item is the larger of the records from this position to RecNum
            ' and the distance to the last listed position plus the total inserted. For example,
            ' RecNum 10, position 3, last position 5 and total 4 give max(8, 7) = 8.
            nRecEnd = CLng(Math.Max(CDbl(oTab.RecNum - nPosCur + 1), CDbl(Split(arrItems(nUpper), "")(0)) - nPosCur + 1 + nTotal))
            For i = 1 To oTab.fieldNum
                oFld = oTab(i)
                If oFld.isMerge Then
                    oRng = NmelrBObnY(oFld, oTab.Style, CInt(nRecEnd), CInt(nPosCur), 0, 1)
                    ClearTracedValues(oRng, oTab.Style)
                    ClearValuesMergedIntoEmpty(oRng, oTab.Style, False, Nothing)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Lengthens the range along the list direction: r2 for row lists, c2 for column lists. Any
    ''' other style leaves the range as it is.
    ''' </summary>
    Friend Sub ExtendRngByStyle(ByRef oRng As xlRng, ByVal nStyle As CESEnum_TabStyle, ByVal nCount As Long)
        With oRng
            If nStyle = CESEnum_TabStyle.tsRowList Then
                .r2 = CInt(.r2 + nCount)
            ElseIf nStyle = CESEnum_TabStyle.tsColList Then
                .c2 = CInt(.c2 + nCount)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Inserts insertRowNum rows or columns into the table that tNode describes, copying from
    ''' CopyFromRc. It rebuilds the template XML and the cell arrays so the two stay aligned.
    ''' </summary>
    Public Sub expandForm(ByVal insertFlag As String, ByVal insertRowNum As Integer, ByVal CopyFromRc As Integer, ByVal tNode As System.Xml.XmlElement, Optional ByVal insertBlankRow As Boolean = True, Optional ByVal CallOnOpenCase As Boolean = False)
        eZcSRqCkxX = True
        Dim bSameRc As Boolean, bMerged As Boolean
        Dim nRc As Integer, nRowsAfter As Integer, nRowsBefore As Integer, nRowDiff As Integer, nMaxRc As Integer
        Dim oRuleAgent As cRuleAgent
        Dim sTabId As String, sMergeFlds As String
        ' The sheet attribute is one-based, while moArrV and moSheetInfo are indexed from zero.
        Dim nSheet As Integer = tNode.GetAttribute("") - 1
        oRuleAgent = New cRuleAgent()
        sTabId = tNode.GetAttribute("")
        Dim sOut As String
        Dim sXml As String = moTpRoot.OuterXml
        sOut = ""
        bSameRc = False
        Dim oNode As System.Xml.XmlElement
        If tNode.GetAttribute("") = 1 Or tNode.GetAttribute("") = 1 Then
            nMaxRc = tNode.GetAttribute(insertFlag & "")
        Else
            oNode = DirectCast(tNode.SelectSingleNode(""), System.Xml.XmlElement)
            nMaxRc = oNode.GetAttribute(insertFlag & "")
            oNode = Nothing
        End If
        ' CopyFromRc 0 means "copy from the row before the last". For example, nMaxRc 10 gives
        ' CopyFromRc 9 and nRc 10, with bSameRc False. When CopyFromRc equals nMaxRc, nRc stays at
        ' nMaxRc and bSameRc is True.
        If CopyFromRc = 0 Then
            CopyFromRc = nMaxRc - 1
        End If
        If CopyFromRc = nMaxRc Then
            bSameRc = True
        End If
        nRc = CopyFromRc
        If nRc < nMaxRc Then
            nRc = nRc + 1
        End If
        bMerged = False
        ' Merged fields on the target row are cleared before expansion. The return value records
        ' whether any were found, so that SetMergeFields(False) runs only in that case.
        sMergeFlds = y3ASUkfBhP.GetIsMergeFldsOnRC(insertFlag, nRc)
        If Not String.IsNullOrEmpty(sMergeFlds) Then
            bMerged = SetMergeFields(sMergeFlds, True)
        End If
        ' The whole template is passed as XML text. The text in sXml is then reloaded into the
        ' owning document, so moTpRoot must be re-read from DocumentElement because the old
        ' element no longer belongs to the loaded tree.
        oRuleAgent.ExpandTableForWeb(sXml, CInt(sTabId), sOut, msPrintProp, insertRowNum, insertFlag, nRc, bSameRc, "")
        oRuleAgent = Nothing
        moTpRoot.OwnerDocument.LoadXml(sXml)
        moTpRoot = moTpRoot.OwnerDocument.DocumentElement
        ' The sheet's row count is read before and after hbKaNFZbKQ processes the new template.
        ' The difference is how many rows the rebuild actually added.
        nRowsBefore = CallByName(moSheetInfo(nSheet), "", CallType.Get, "")
        hbKaNFZbKQ(moTpRoot)
        nRowsAfter = CallByName(moSheetInfo(nSheet), "", CallType.Get, "")
        nRowDiff = nRowsAfter - nRowsBefore
        ' Depending on insertFlag, the cell arrays are shifted with wcHlEWF5QV or lJxlV0dyLG. In
        ' the wcHlEWF5QV case, rows added beyond insertRowNum are also opened up after nRowsBefore
        ' + insertRowNum.
        If insertFlag = "" Then
            wcHlEWF5QV(moArrV(nSheet), CopyFromRc, insertRowNum, insertBlankRow)
            If nRowDiff > CInt(insertBlankRow) Then
                wcHlEWF5QV(moArrV(nSheet), nRowsBefore + insertRowNum, nRowDiff - insertRowNum, True)
            End If
        Else
            lJxlV0dyLG(moArrV(nSheet), CopyFromRc, insertRowNum, insertBlankRow)
        End If
        If bMerged Then
            SetMergeFields(sMergeFlds, False)
        End If
        ' The follow-up call starts after the source row and covers insertRowNum rows when copying
        ' below the last row. It starts at the source row and covers one more row when copying the
        ' last row. The sheet is passed one-based again.
        If Not CallOnOpenCase Then
            HY5lQ0ulgl(True, insertFlag, CInt(IIf(CopyFromRc < nMaxRc, CopyFromRc + 1, CopyFromRc)), CInt(IIf(CopyFromRc < nMaxRc, insertRowNum, insertRowNum + 1)), nSheet + 1)
        End If
    End Sub

    ''' <summary>
    ''' Clears or restores the merge fields named in a comma-separated list and returns True when at
    ''' least one listed field exists and is a merge field.
    ''' </summary>
    Private Function SetMergeFields(ByVal sFlds As String, ByVal bMerge As Boolean) As Boolean
        Dim arrFlds() As String
        Dim bFound As Boolean = False
        ' When sgWSKCfx6A is not visible or the list is empty, nothing is touched and False is
        ' returned, so expandForm skips the later restore.
        If Not sgWSKCfx6A.Visible Then
            Return bFound
        End If
        If String.IsNullOrEmpty(sFlds) Then
            Return bFound
        End If
        Dim oFld As xlField
        Dim sFld As String
        arrFlds = sFlds.Split(","c)
        For Each sFld In arrFlds
            oFld = Tables.GetFld(sFld)
            ' Unknown names and non-merge fields are skipped. With bMerge True, the traced values
            ' are cleared using the parent table's style; with bMerge False, XCGlbIT6eK is applied
            ' to the field.
            If oFld IsNot Nothing AndAlso oFld.isMerge Then
                If bMerge Then
                    ClearTracedValues(oFld.rng, CType(oFld.Parent, xlTable).Style)
                Else
                    XCGlbIT6eK(oFld)
                End If
                bFound = True
            End If
        Next
        Return bFound
    End Function

End Class
End Namespace
