' Moves field data between sheet cells held by BaseBook and the tables stored through Y2SSopIHnn,
' and generates auto ids, barcodes and record files for the current record. ApplyFieldBinds writes
' a field's bound values into their tables, refreshes those tables through yuJlcSGHc0,
' recalculates formulas when needed and runs the rules found for the touched tables.
' FillTableFromDb goes the other way, copying one stored row into the cells of a table. The
' trigger methods find the field at a cell, push sheet data to the local database with
' xl_2_localDb, ask cESM to create auto ids or barcodes, and then refresh the affected tables.
Imports CLDBCommon
Imports ESWeb10.ESWeb10.inc
Imports ESWeb10.ESWeb10
Imports System.Web
Imports ESCore

Namespace ESWeb10.ESWeb10


Partial Public Class BaseBook

    ''' <summary>
    ''' Bind slots 0 to 9 of the field map values to target fields and slot 10 names the field to
    ''' focus. The result is False only when rule application fails, with the error stored in
    ''' DhDSLOYbDl. bCancel and bRefresh change only through Rule_Apply, and focusFldId keeps the
    ''' caller's value when slot 10 is unbound.
    ''' </summary>
    Friend Function ApplyFieldBinds(ByVal fldId As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByVal bindValues As String, ByRef bCancel As Boolean, ByRef bRefresh As Boolean, ByRef focusFldId As Integer) As Boolean
        Dim oParams As cESParams
        Dim arrValues() As String
        Dim oInsRowParams As cESParams, oInsCellParams As cESParams, oKeyParams As cESParams
        Dim hashTabs As Hashtable
        Dim bindFldId As Integer
        Dim oBind As ESRtFldStd_BindTo
        Dim oEnum As IEnumerator
        Dim fld As xlField = y3ASUkfBhP.GetFld(fldId)
        Dim tp As xlTable = CType(fld.Parent, xlTable)
        oParams = New cESParams
        oInsRowParams = New cESParams
        oInsCellParams = New cESParams
        ' Entry i of arrValues is the value for bind slot i, so bindValues must supply an entry
        ' for every bound slot up to 9.
        arrValues = Split(bindValues, "")
        oKeyParams = New cESParams
        ' One key parameter, reused for every delete and update below, limits each table operation
        ' to the rows of the current record.
        oKeyParams.SetText(0, "", sgWSKCfx6A.kk)
        hashTabs = New Hashtable
        Dim bindFld As xlField
        Dim bindTp As xlTable
        Dim oRulesNode As System.Xml.XmlElement
        Dim tabList As String
        Dim ruleIds As String = ""
        Dim tabName As String
        Dim value As Object
        Dim oRules As Rules
        Dim oEntry As Object

        ' hashTabs maps each touched table to the names of the fields written into it. The first
        ' visit to a table also resets its rows before any value is written.
        For i As Integer = 0 To 9
            oBind = fld.m_oFldIdBinds.Item(i)
            bindFldId = oBind.BindRtfId
            If bindFldId <> 0 Then
                bindFld = y3ASUkfBhP.GetFld(bindFldId)
                bindTp = CType(bindFld.Parent, xlTable)
                value = arrValues(i)
                ' An empty value is skipped for number fields so that no conversion to Double is
                ' attempted.
                If value = "" And bindFld.BaseType = CESEnum_BaseType.esNumber Then Continue For
                ' The value goes through NyhSHq8yQL with the target field's base type before the
                ' typed parameter is built from it below.
                NyhSHq8yQL(value, bindFld.BaseType, False, True, CESEnum_TimeFmt.esDefault)
                tabName = bindTp.LocalName
                If hashTabs.ContainsKey(tabName) Then
                    hashTabs(tabName) = hashTabs(tabName) & "" & bindFld.LocalName
                Else
                    hashTabs.Add(tabName, bindFld.LocalName)
                    ' Fixed tables keep their rows. Other tables are cleared for this record and
                    ' given exactly one new row, so the update below always has a row to hit.
                    If bindTp.Style <> CESEnum_TabStyle.esFixed Then
                        Y2SSopIHnn.DeleteTable(tabName, oKeyParams)
                        oInsRowParams.SetText(0, "", sgWSKCfx6A.kk)
                        oInsRowParams.SetInt(1, "", 1)
                        oInsCellParams.SetText(0, "", sgWSKCfx6A.kk)
                        oInsCellParams.SetInt(1, "", 1)
                        If bindTp.Style = CESEnum_TabStyle.esRowList Then
                            ' The position is one-based relative to the table's origin. For
                            ' example, rowIndex 12 in a row list starting at row 10 gives 12 - 10
                            ' + 1 = 3.
                            oInsRowParams.SetInt(2, "", rowIndex - bindTp.rng.r1 + 1)
                            Y2SSopIHnn.InsertTable(tabName, oInsRowParams)
                        ElseIf bindTp.Style = CESEnum_TabStyle.esColList Then
                            oInsRowParams.SetInt(2, "", colIndex - bindTp.rng.c1 + 1)
                            Y2SSopIHnn.InsertTable(tabName, oInsRowParams)
                        Else
                            ' Tables that are neither fixed, row lists nor column lists need both
                            ' the row and the column offset to place the new row.
                            oInsCellParams.SetInt(2, "", rowIndex - bindTp.rng.r1 + 1)
                            oInsCellParams.SetInt(3, "", colIndex - bindTp.rng.c1 + 1)
                            Y2SSopIHnn.InsertTable(tabName, oInsCellParams)
                        End If
                    End If
                End If
                ' The parameters are cleared so each update writes only the current bind field,
                ' typed by uaES18IDXV from its base type. A type outside the three cases leaves
                ' the parameters empty.
                oParams.Clear()
                Select Case uaES18IDXV(bindFld.BaseType)
                    Case ESDataTypes.esDate
                        oParams.SetDate(0, bindFld.LocalName, CDate(value))
                    Case ESDataTypes.esDouble
                        oParams.SetDouble(0, bindFld.LocalName, CDbl(value))
                    Case ESDataTypes.esText
                        oParams.SetText(0, bindFld.LocalName, CStr(value))
                End Select
                Y2SSopIHnn.UpdateTable(tabName, oParams, oKeyParams)
            End If
        Next

        ' Slot 10 is not a value bind. Its field id only becomes the focus target.
        oBind = fld.m_oFldIdBinds.Item(10)
        bindFldId = oBind.BindRtfId
        If bindFldId <> 0 Then
            focusFldId = bindFldId
        End If

        ' Each tabList entry joins a table name with its written field names. Hashtable
        ' enumeration order is not defined, so the order of the entries is not fixed.
        oEnum = hashTabs.GetEnumerator()
        tabList = ""
        While oEnum.MoveNext()
            oEntry = oEnum.Current
            PubWeb.f_appItemToList(oEntry.Key & "" & oEntry.Value, tabList, "", True)
            oEntry = Nothing
        End While

        ' The touched tables are refreshed before formulas and rules run, so both see the newly
        ' written values.
        yuJlcSGHc0(tabList, False, True, False, False, True)
        If NeedCalFormulas Then
            CalFormulas()
        End If

        ' Rules are applied only when ruleIds is non-empty after Rules.GetRules has looked up the
        ' rules for the touched tables.
        oRulesNode = CType(moTpRoot.SelectSingleNode(""), System.Xml.XmlElement)
        Rules.GetRules(ruleIds, tabList, oRulesNode)
        If Not String.IsNullOrEmpty(ruleIds) Then
            oRules = New Rules
            ' The rules receive the source field's sheet and cell position. A failed rule copies
            ' its error number and text into DhDSLOYbDl and makes the whole call return False.
            If Not oRules.Rule_Apply("", ruleIds, Nothing, UdiSM0F8q5, Nothing, Me, bCancel, bRefresh, False, fld.sheetId, rowIndex, colIndex, -1, -1) Then
                SetErr(DhDSLOYbDl, CStr(oRules.errNumber), oRules.errDescription, "")
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only the first returned record is read. Each column that matches a field of tp is written
    ''' into the field's top-left cell through ProcOneCell_.
    ''' </summary>
    Friend Sub FillTableFromDb(ByVal tp As xlTable, Optional ByVal bRefresh As Boolean = False, Optional ByVal fldList As String = "", Optional ByVal fldIds As String = "", Optional ByVal lockedFldIds As String = "", Optional ByVal bFillStyle As Boolean = False, Optional ByVal bFillFormula As Boolean = False, Optional ByVal bProtectOthers As Boolean = False)
        Dim oParams As cESParams = New cESParams
        oParams.SetText(0, "", sgWSKCfx6A.kk)
        Dim i As Integer
        Dim sheetRows As ArrayList
        Dim bLocked As Boolean, bInFldIds As Boolean, bProtect As Boolean
        Dim sheetIdx As Integer
        Dim hashCell As Hashtable
        Dim fld As xlField
        Dim fldName As String
        Dim value As Object

        ' The column list is fldList when it is given, and otherwise the table's full field list.
        ' The key parameter selects the current record.
        Using rs As IESRecordset = Y2SSopIHnn.SelectTable("" & CStr(tp.tabId), CStr(IIf(Len(fldList) > 0, fldList, tp.fldsList)), oParams)
            ' With no stored row the cells stay as they are.
            If rs.eof Then
                Exit Sub
            End If
            ' SheetId is one-based, while moArrV is indexed from zero.
            sheetIdx = tp.SheetId - 1
            sheetRows = CType(moArrV(sheetIdx), ArrayList)
            For i = 0 To rs.fieldCount - 1
                fldName = rs.fieldName(i)
                fld = tp(fldName)
                If fld IsNot Nothing Then
                    bInFldIds = pubfunc.f_itemExists(fldName, fldIds, "")
                    bLocked = False
                    If Len(lockedFldIds) > 0 Then
                        bLocked = pubfunc.f_itemExists(fldName, lockedFldIds, "")
                    End If
                    ' Protection is worked out before the web-login override below. A field is
                    ' protected only when bProtectOthers is set and the field is not listed in
                    ' lockedFldIds.
                    bProtect = bProtectOthers AndAlso Not bLocked
                    ' Under a web login, any field with a non-zero LocType is filled as locked
                    ' whatever lockedFldIds says.
                    If fld.LocType <> 0 And UdiSM0F8q5.loginType = CESEnum_LoginType.esWeb Then
                        bLocked = True
                    End If
                    value = rs.fields(i, "")
                    ' sheetRows is indexed by row and then by column. Each cell is a Hashtable
                    ' that ProcOneCell_ updates.
                    hashCell = CType(sheetRows(fld.rng.r1)(fld.rng.c1), Hashtable)
                    ProcOneCell_(hashCell, CStr(value), fld, bRefresh, sheetIdx, fld.rng.r1, fld.rng.c1, bLocked, False, "", 0, False, False, False, bFillStyle, bFillFormula, bProtect)
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The result is True only for a required table, and then either when fldids is empty or when
    ''' any field id of the table appears in fldids. Otherwise the function returns False.
    ''' </summary>
    Private Function RequiredTableHasFields(ByVal tp As ESRtTable, ByVal fldids As String) As Boolean
        Dim i As Integer

        RequiredTableHasFields = False
        If tp.Required = False Then Return RequiredTableHasFields

        If fldids = "" Then Return True
        For i = 0 To tp.Fields.Count - 1
            If PubWeb.f_itemExists(CStr(tp.Fields.Item(i).Id), fldids, "") Then Return True
        Next

    End Function

    ''' <summary>
    ''' A position with no field does nothing. Otherwise the auto ids of the field at that cell are
    ''' created, with the selection limited to that single cell.
    ''' </summary>
    Friend Sub TriggerAutoIdAt(ByVal sheetId As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer)
        Dim rng As xlRng
        Dim fld As xlField
        fld = GetFldWithPosition(sheetId, rowIndex, colIndex)
        If fld Is Nothing Then Exit Sub

        rng = New xlRng
        ' The end coordinates of -1 are passed to Tv9JPRD5Xc together with the cell's row, column
        ' and sheet.
        rng.Tv9JPRD5Xc(rowIndex, colIndex, -1, -1, sheetId)
        CreateTriggeredAutoIds(fld.TriggerAutoId, TryCast(fld.Parent, xlTable).LocalName, True, rng)
    End Sub

    ''' <summary>
    ''' triggerAutoId is a list of key and value pairs. The values are grouped by key into
    ''' queryGroup, and CreAutoIdBeforeSave creates the ids from it. A failure is raised as an error
    ''' carrying cESM's error number and description.
    ''' </summary>
    Friend Sub CreateTriggeredAutoIds(ByVal triggerAutoId As String, ByVal currSheetLocalName As String, Optional ByVal bUseSelection As Boolean = False, Optional ByRef rng As xlRng = Nothing)
        Dim arrayByVal() As String
        Dim arrayItm() As String
        Dim queryGroup As String
        Dim hash As Hashtable
        Dim i As Integer
        Dim item As String
        Dim qry As cESM
        Dim pCreatedAutoId As String

        ' The sheet is written to the local database first, so the id generator works on the
        ' current cell values.
        xl_2_localDb(currSheetLocalName, bUseSelection, rng)
        queryGroup = ""
        hash = New Hashtable

        ' Each item must split into at least two parts, or reading arrayItm(1) fails. A repeated
        ' key appends its value to the key's existing entry instead of adding a new one.
        arrayByVal = Split(triggerAutoId, "")
        For i = 0 To arrayByVal.Length - 1
            arrayItm = Split(arrayByVal(i), "")
            If hash.ContainsKey(arrayItm(0)) Then
                hash(arrayItm(0)) = hash(arrayItm(0)) + "" + arrayItm(1)
            Else
                hash.Add(arrayItm(0), arrayItm(1))
            End If
        Next

        For Each item In hash.Keys
            PubWeb.f_appItemToList(CStr(item + "" + hash(item)), queryGroup, "", True)
        Next

        qry = New cESM
        qry.Connect(UdiSM0F8q5.m_stateForEsCore3, "", UdiSM0F8q5.localDBKey)
        pCreatedAutoId = ""
        ' The tables named in pCreatedAutoId are refreshed afterwards, but only when the call
        ' returns some.
        If Not qry.CreAutoIdBeforeSave(sgWSKCfx6A.kk, sgWSKCfx6A.RtId, sgWSKCfx6A.wftId, sgWSKCfx6A.RcId, sgWSKCfx6A.WiId, pCreatedAutoId, queryGroup, 0) Then
            Err.Raise(qry.ErrNumber, Description:=qry.ErrDescription)
        End If
        If Not String.IsNullOrEmpty(pCreatedAutoId) Then
            yuJlcSGHc0(pCreatedAutoId, False, True, True, False, False)
        End If
    End Sub

    Friend Sub TriggerEncodeAt(ByVal sheetId As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer)
        Dim rng As xlRng
        Dim fld As xlField
        fld = GetFldWithPosition(sheetId, rowIndex, colIndex)
        If fld Is Nothing Then Exit Sub

        rng = New xlRng
        rng.Tv9JPRD5Xc(rowIndex, colIndex, -1, -1, sheetId)
        CreateTriggeredBarcodes(fld.TriggerEncode, TryCast(fld.Parent, xlTable).LocalName, True, rng)
    End Sub

    ''' <summary>
    ''' Works like CreateTriggeredAutoIds, except that each grouped value gets a barcode size before
    ''' cESM.CreBarcode is called.
    ''' </summary>
    Friend Sub CreateTriggeredBarcodes(ByVal triggerEncode As String, ByVal currSheetLocalName As String, Optional ByVal bUseSelection As Boolean = False, Optional ByRef rng As xlRng = Nothing)
        Dim arrayEncode() As String
        Dim arrayItm() As String
        Dim queryGroup As String
        Dim hash As Hashtable
        Dim i As Integer
        Dim item As String
        Dim qry As cESM
        Dim pCreatedEncode As String


        queryGroup = ""
        hash = New Hashtable
        xl_2_localDb(currSheetLocalName, bUseSelection, rng)

        arrayEncode = Split(triggerEncode, "")
        For i = 0 To arrayEncode.Length - 1
            arrayItm = Split(arrayEncode(i), "")
            If hash.ContainsKey(arrayItm(0)) Then
                hash(arrayItm(0)) = hash(arrayItm(0)) + "" + arrayItm(1)
            Else
                hash.Add(arrayItm(0), arrayItm(1))
            End If
        Next

        For Each item In hash.Keys
            PubWeb.f_appItemToList(CStr(item + "" + hash(item)), queryGroup, "", True)
        Next
        ' The list is copied before AppendBarcodeSize rewrites queryGroup in place. The refresh
        ' below therefore uses the grouping without sizes.
        pCreatedEncode = queryGroup
        AppendBarcodeSize(queryGroup)

        qry = New cESM
        qry.Connect(UdiSM0F8q5.m_stateForEsCore3, "", UdiSM0F8q5.localDBKey)
        If Not qry.CreBarcode(sgWSKCfx6A.kk, sgWSKCfx6A.RtId, sgWSKCfx6A.wftId, sgWSKCfx6A.RcId, queryGroup) Then
            Err.Raise(qry.ErrNumber, Description:=qry.ErrDescription)
        End If
        If Not String.IsNullOrEmpty(pCreatedEncode) Then
            yuJlcSGHc0(pCreatedEncode, False, True, False, True, False)
        End If

    End Sub
    ''' <summary>
    ''' Each segment of encode must hold an ampersand. Its first part is a key and its second part
    ''' is a list of items separated by hash signs. Every item gets the fixed size 300 by 300: "a#b"
    ''' becomes "a$300x300" and "b$300x300" joined as a list. A repeated key makes d.Add throw, and
    ''' a result with no entries becomes an empty string.
    ''' </summary>
    Private Sub AppendBarcodeSize(ByRef encode As String)
        Dim longth As Integer = 300
        Dim i As Integer
        Dim j As Integer
        Dim heigth As Integer = 300
        Dim tempstr As String
        Dim tempstr2() As String
        Dim n As Integer
        Dim d As New Dictionary(Of String, String)
        Dim str() As String = Split(encode, "3-abc5684tylkh")
        Dim m As Integer

        m = UBound(str)
        For i = 0 To m
            Dim oldvalue As String
            Dim newvalue As String
            oldvalue = Split(str(i), "&")(0)
            newvalue = Split(str(i), "&")(1)

            tempstr2 = Split(newvalue, "#")
            n = UBound(tempstr2)
            newvalue = ""
            For j = 0 To n
                tempstr = tempstr2(j) + "$" + CStr(longth) + "x" + CStr(heigth)
                PubWeb.f_appItemToList(tempstr, newvalue, "", True)

            Next
            d.Add(oldvalue, newvalue)

        Next
        ' The dictionary is joined back into one string with its own pair and item separators.
        If d.Count > 0 Then
            encode = PubWeb.joinHash(d, "19-abc5684tylkh", "20-abc5684tylkh", True)
        Else
            encode = ""
        End If
    End Sub

    ''' <summary>
    ''' Copies the ES_WorkFlow row for the current root node and workflow into PZFSQxFnY5. The first
    ''' five columns are read by position as strings and WFType is read by name as an integer.
    ''' </summary>
    Private Sub LoadWorkFlowInfo()
        Dim arr As CLDBCommon.cESParams = New CLDBCommon.cESParams
        Dim rs As CLDBCommon.IESRecordset
        arr.SetText(0, ESCore.ConstKeyNodeID_RootNode, sgWSKCfx6A.RtId)
        arr.SetInt(1, ESCore.ConstKeyWFID, sgWSKCfx6A.wftId)
        rs = Y2SSopIHnn.SelectTable("ES_WorkFlow", "RefNodeID,RefCcId,RefPrpIns,RefSubTpIns,BookmarkCodes,WFType", arr)
        Using rs
            With rs
                ' When there is no row, the fields of PZFSQxFnY5 keep their earlier values.
                If .eof = True Then Exit Sub
                PZFSQxFnY5.EKhSzuZfq6 = CStr(.fields(0))
                PZFSQxFnY5.HIuc6Tjum7 = CStr(.fields(1))
                PZFSQxFnY5.XaocabqL0p = CStr(.fields(2))
                PZFSQxFnY5.qOTclPyrtG = CStr(.fields(3))
                PZFSQxFnY5.OoIcSO2ODt = CStr(.fields(4))
                PZFSQxFnY5.fbucchm5sp = CInt(.fields("WFType"))
            End With
        End Using
    End Sub

    ''' <summary>
    ''' number must convert with CInt, or the call throws.
    ''' </summary>
    Private Sub SetErr(ByRef oErr As ErrInfo, ByVal number As String, ByVal description As String, ByVal source As String)
        oErr.Number = CInt(number)
        oErr.Description = description
        ' The new source is pushed onto the existing source chain instead of replacing it.
        oErr.Source = PubWeb.push(source, oErr.Source)
    End Sub

    ''' <summary>
    ''' Builds a record file for the current template from the rules of type 6. When saveCase is off
    ''' it returns the last matching rule name, which is Nothing if no rule matched. When saveCase
    ''' is on it returns the file name, falling back to the template name. On failure err is set and
    ''' the function returns Nothing.
    ''' </summary>
    Public Function CreateRcFile(ByVal rootPath As String, ByVal saveCase As Boolean, ByRef err As String, ByVal ruleIds As String) As String
        Dim sRuleName As String = Nothing
        Dim oCasePic As ESCasePic
        Dim oTmp As cTmp
        Dim oTmpRepo As cTmpRepo
        Dim tmpFileName As String, rcFileName As String
        ' The working path adds Timer and Rnd to rootPath so that separate calls are unlikely to
        ' share a file.
        Dim filePath As String = rootPath + "" + CStr(Timer) + CStr(Rnd())

        tmpFileName = ""
        oTmpRepo = New cTmpRepo
        oTmpRepo.Connect(UdiSM0F8q5.m_stateForEsCore3, "", "")
        oTmp = oTmpRepo.GetOne(sgWSKCfx6A.RtId, CESEnum_KeyName.esId, False)
        oCasePic = New ESCasePic
        oCasePic.Connect(UdiSM0F8q5.m_stateForEsCore3, "", "")
        rcFileName = ""
        ' When the template does not save files, the function returns an empty file name without
        ' querying any rules.
        If oTmp.Prop.SaveFile Then
            If Not oTmpRepo.GetTmpFile(sgWSKCfx6A.RtId, filePath, tmpFileName, CType(oTmp.FileFormat, CESEnum_fileFormat), True) Then
                err = oTmpRepo.ErrDescription
                Exit Function
            End If
            Dim oFilter As CESType_FilterRule = New CESType_FilterRule
            oFilter.rtIds = sgWSKCfx6A.RtId
            oFilter.Ids = ruleIds
            oFilter.RuleType = CStr(6)
            ' With saveCase set, the op filter joins codes 0 and 1. Otherwise it holds only the
            ' save-record op.
            oFilter.Op = CStr(IIf(saveCase, CStr(0) + "" + CStr(1), Enum_esRuleOp.esSaveRc))
            If sgWSKCfx6A.wftId > 0 Then
                oFilter.wftId = sgWSKCfx6A.wftId
            End If
            Dim oRuleList As cRuleInsDTs = SimpleQry.GetRulesMail(oFilter, UdiSM0F8q5.m_stateForEsCore3)
            For Each oRule As cRuleInsDT In oRuleList
                ' Only rules marked with AttForm produce a file. Each one goes through d7oSTHFip5
                ' with its own field id list.
                If Not oRule.AttForm Then Continue For
                sRuleName = oRule.RuleName
                If Not d7oSTHFip5(rootPath, filePath, oRule.AttShowRtfIds, sRuleName, err) Then
                    Exit Function
                End If
                ' A rule without a field list names the full record file. When the record is not
                ' being saved as a case, that name is stored right away through SaveRcFile_.
                If String.IsNullOrEmpty(oRule.AttShowRtfIds) Then
                    rcFileName = sRuleName
                    If Not saveCase Then
                        oCasePic.SaveRcFile_(sgWSKCfx6A.RtId, sgWSKCfx6A.RcId, rcFileName)
                    End If
                End If
            Next
            If Not saveCase Then
                Return sRuleName
            End If
            ' When no rule named a full file, one is built under the template's name with no field
            ' list.
            If String.IsNullOrEmpty(rcFileName) Then
                rcFileName = oTmp.Name
                If Not d7oSTHFip5(rootPath, filePath, "", rcFileName, err) Then
                    Exit Function
                End If
            End If
        End If
        Return rcFileName
    End Function
End Class


End Namespace
