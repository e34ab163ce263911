' Writes scanned barcode and ID-card data into the workbook's bound tables, regenerates auto ids
' and barcodes, loads table rows into sheet cells, and builds report case files. SplitBarcodeText
' and SetIdCardInfo split an input string into parts and write each part into the table of a bound
' field, in the row at the scan position keyed by kk. They then refresh those fields with
' showDataOnFlds, recalculate formulas when needed, and apply the matching rules with op "first".
' MakeAutoIdOnFldChged and EncodeOnFldChged first copy sheet data to the local database with
' xl_2_localDb, then group "table.field" items into a "table:f1,f2;..." list for cESM, and finally
' show the results. The Function methods record failures in m_err through assignErr and return
' False, while the auto-id and encode Subs raise errors instead.
Option Explicit On


Imports System.Web
Imports System.Xml
Imports ADODB
Imports ESCal
Imports System.Data.SqlClient
Imports ESDm
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports ESBasic.ObjectTranslator
Imports ESBasic
Imports ESBasic.Reflection
Imports CLDBCommon

Imports System.Collections.Generic
Imports ESCalCln10
Imports ESWeb10.ESWeb10.inc

Imports NPOI.HSSF.UserModel
Imports NPOI.HSSF.Extractor
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace ESWeb10.ESWeb10

    Partial Public Class BaseBook
#Region "属性="

#End Region

#Region "成员变量"

#End Region

        ''' <summary>
        ''' Looks up the barcode standard named by the scanned field's stdName, splits barcodeText
        ''' by its SplitChars, and writes one part into each bound field whose BindRtfId is nonzero.
        ''' Returns False with m_err set when the standard is not found or rule application fails;
        ''' bHasOps and bExpanded are only passed through to Rule_Apply.
        ''' </summary>
        Friend Function SplitBarcodeText(ByVal rtfId As Integer, ByVal r As Integer, ByVal c As Integer, ByVal barcodeText As String, ByRef bHasOps As Boolean, ByRef bExpanded As Boolean) As Boolean
            Dim updParams As cESParams
            Dim parts() As String
            Dim rowParams, cellParams, keyParams As cESParams
            Dim tabFlds As Hashtable
            Dim bindRtfId, partIdx As Integer
            Dim bind As ESRtFldStd_BindTo
            Dim barCode As ESStd2dBarCode
            Dim barCodeRepo As ESStd2dBarCodeRepo
            Dim en As IEnumerator
            Dim fld As xlField = m_oTabs.GetFld(rtfId)
            Dim tab As xlTable = CType(fld.Parent, xlTable)
            updParams = New cESParams
            rowParams = New cESParams
            cellParams = New cESParams
            barCode = New ESStd2dBarCode
            barCodeRepo = New ESStd2dBarCodeRepo
            ' The repository must be connected before GetOne; the ESStd2dBarCode created above is
            ' replaced by the GetOne result.
            barCodeRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            barCode = barCodeRepo.GetOne(fld.stdName)
            If barCode Is Nothing Then
                assignErr(m_err, CStr(barCodeRepo.ErrNumber), barCodeRepo.ErrDescription, "SplitBarcodeText")
                Return False
            End If
            ' VB Split treats SplitChars as one whole delimiter, so "A01|7|X" split by "|" gives
            ' three parts.
            parts = Split(barcodeText, barCode.SplitChars)
            keyParams = New cESParams
            keyParams.SetText(0, "kk", thisBook.kk, False, False, Nothing)
            tabFlds = New Hashtable
            Dim bindFld As xlField
            Dim bindTab As xlTable
            Dim tsNode As XmlElement
            Dim fldList As String
            Dim ruleIds As String = ""
            Dim tabName As String
            Dim value As Object
            Dim idx As Integer
            Dim ruleObj As Rules
            For idx = 0 To fld.m_oFldIdBinds.Count - 1
                bind = fld.m_oFldIdBinds.Item(idx)
                bindRtfId = bind.BindRtfId
                If bindRtfId <> 0 Then
                    bindFld = m_oTabs.GetFld(bindRtfId)
                    bindTab = CType(bindFld.Parent, xlTable)
                    ' Part numbers are 1-based, so No 2 selects parts(1). A part number outside
                    ' the split result falls back to the first part: No 5 with three parts gives
                    ' index 4, which is reset to 0, and No 0 gives -1, which is also reset to 0.
                    partIdx = barCode.GetPartById(bind.PartId).No - 1
                    If parts.Length = 0 Then
                        value = ""
                    Else
                        If partIdx < 0 OrElse partIdx > parts.Length - 1 Then
                            partIdx = 0
                        End If
                        value = parts(partIdx)
                    End If
                    ' The value goes to xl_getV with the bound field's base type before the typed
                    ' CDate, CDbl or CStr conversions below.
                    xl_getV(value, bindFld.BaseType, False, True, CESEnum_TimeFmt.tfDefault)
                    tabName = bindTab.LocalName
                    ' kk and, in a list, the place of the row at the scan (a cross table's cell) key
                    ' the reset and the update, so the list's other rows stay.
                    keyParams.Clear()
                    keyParams.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                    If bindTab.Style = CESEnum_TabStyle.tsRowList Then
                        ' rn is the 1-based offset from the table's first row (r=7, r1=5 gives
                        ' rn=3). Column lists use the column offset instead, and cross tables key
                        ' on both rn and cn.
                        keyParams.SetInt(1, "rn", r - bindTab.rng.r1 + 1, False, Nothing)
                    ElseIf bindTab.Style = CESEnum_TabStyle.tsColList Then
                        keyParams.SetInt(1, "rn", c - bindTab.rng.c1 + 1, False, Nothing)
                    ElseIf bindTab.Style <> CESEnum_TabStyle.tsFree Then
                        keyParams.SetInt(1, "rn", r - bindTab.rng.r1 + 1, False, Nothing)
                        keyParams.SetInt(2, "cn", c - bindTab.rng.c1 + 1, False, Nothing)
                    End If
                    ' The first field seen for a table resets it: its row at the scan position is
                    ' deleted and inserted anew with mark 1. Later fields of the same table only
                    ' update that row.
                    If tabFlds.ContainsKey(tabName) Then
                        ' tabFlds collects the touched fields per table as "f1,f2". It later
                        ' becomes fldList, which drives both the display refresh and the rule
                        ' lookup.
                        tabFlds(tabName) = tabFlds(tabName) & "," & bindFld.LocalName
                    Else
                        tabFlds.Add(tabName, bindFld.LocalName)
                        If bindTab.Style <> CESEnum_TabStyle.tsFree Then
                            ' The delete runs before the insert, so a second scan at the same
                            ' position replaces that row instead of adding a duplicate.
                            m_oDba.DeleteTable(tabName, keyParams, Nothing, Nothing, Nothing)
                            rowParams.Clear()
                            cellParams.Clear()
                            rowParams.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                            rowParams.SetInt(1, "mark", 1, False, Nothing)
                            cellParams.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                            cellParams.SetInt(1, "mark", 1, False, Nothing)
                            If bindTab.Style = CESEnum_TabStyle.tsRowList Then
                                rowParams.SetInt(2, "rn", r - bindTab.rng.r1 + 1, False, Nothing)
                                m_oDba.InsertTable(tabName, rowParams, Nothing, Nothing, Nothing)
                            ElseIf bindTab.Style = CESEnum_TabStyle.tsColList Then
                                rowParams.SetInt(2, "rn", c - bindTab.rng.c1 + 1, False, Nothing)
                                m_oDba.InsertTable(tabName, rowParams, Nothing, Nothing, Nothing)
                            Else
                                cellParams.SetInt(2, "rn", r - bindTab.rng.r1 + 1, False, Nothing)
                                cellParams.SetInt(3, "cn", c - bindTab.rng.c1 + 1, False, Nothing)
                                m_oDba.InsertTable(tabName, cellParams, Nothing, Nothing, Nothing)
                            End If
                        End If
                    End If
                    updParams.Clear()
                    ' Each pass sends a single column. A base type that maps to none of these
                    ' three cases adds no column to updParams.
                    Select Case dbType_(bindFld.BaseType)
                        Case ESDataTypes.esDate
                            updParams.SetDate(0, bindFld.LocalName, CDate(value), False, Nothing)
                        Case ESDataTypes.esDouble
                            updParams.SetDouble(0, bindFld.LocalName, CDbl(value), False, Nothing)
                        Case ESDataTypes.esText
                            updParams.SetText(0, bindFld.LocalName, CStr(value), False, False, Nothing)
                    End Select
                    ' For a free-style table no row is inserted first, so the update only changes
                    ' rows that already exist.
                    m_oDba.UpdateTable(tabName, updParams, keyParams, Nothing, Nothing, Nothing)
                End If
            Next
            ' Flattens tabFlds into "tab:f1,f2;tab2:f3". The order follows Hashtable enumeration,
            ' not scan order.
            en = tabFlds.GetEnumerator()
            fldList = ""
            While en.MoveNext()
                With en.Current
                    pubfunc.f_appItemToList(.key & ":" & .value, fldList, ";", True)
                End With
            End While
            ' Reloads only the changed fields from the database into their cells, so the sheet
            ' shows what was written.
            showDataOnFlds(fldList, False, True, False, False, True)
            If NeedCalFormulas Then
                CalFormulas()
            End If
            ' Rules.GetRules fills ruleIds from fldList and the template's ts node. When ruleIds
            ' comes back non-empty, those rules are applied with op "first" at the scanned sheet
            ' and cell.
            tsNode = CType(moTpRoot.SelectSingleNode("ts"), XmlElement)
            Rules.GetRules(ruleIds, fldList, tsNode)
            If Not String.IsNullOrEmpty(ruleIds) Then
                ruleObj = New Rules
                If Not ruleObj.Rule_Apply("first", ruleIds, Nothing, thisConn, Nothing, Me, bHasOps, bExpanded, False, fld.sheetId, r, c, -1, -1) Then
                    assignErr(m_err, CStr(ruleObj.errNumber), ruleObj.errDescription, "SplitBarcodeText")
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Follows the same flow as SplitBarcodeText, but the input is "|"-separated and binds are
        ''' positional: bind i takes part i for i from 0 to 9, and bind 10 names the photo field. It
        ''' expects at least eleven binds and enough parts for every bound index it reaches.
        ''' </summary>
        Friend Function SetIdCardInfo(ByVal rtfId As Integer, ByVal r As Integer, ByVal c As Integer, ByVal IdCardInfo As String, ByRef bHasOps As Boolean, ByRef bExpanded As Boolean, ByRef photoRtfId As Integer) As Boolean
            Dim updParams As cESParams
            Dim parts() As String
            Dim rowParams, cellParams, keyParams As cESParams
            Dim tabFlds As Hashtable
            Dim bindRtfId, partIdx As Integer
            Dim bind As ESRtFldStd_BindTo
            Dim en As IEnumerator
            Dim fld As xlField = m_oTabs.GetFld(rtfId)
            Dim tab As xlTable = CType(fld.Parent, xlTable)
            updParams = New cESParams
            rowParams = New cESParams
            cellParams = New cESParams
            parts = Split(IdCardInfo, "|")
            keyParams = New cESParams
            keyParams.SetText(0, "kk", thisBook.kk, False, False, Nothing)
            tabFlds = New Hashtable
            Dim bindFld As xlField
            Dim bindTab As xlTable
            Dim tsNode As XmlElement
            Dim fldList As String
            Dim ruleIds As String = ""
            Dim tabName As String
            Dim value As Object
            Dim idx As Integer
            Dim ruleObj As Rules
            For idx = 0 To 9
                bind = fld.m_oFldIdBinds.Item(idx)
                bindRtfId = bind.BindRtfId
                If bindRtfId <> 0 Then
                    bindFld = m_oTabs.GetFld(bindRtfId)
                    bindTab = CType(bindFld.Parent, xlTable)
                    partIdx = idx
                    value = parts(partIdx)
                    ' An empty date part is skipped before its table is registered. If it is the
                    ' first bound field of its table, the reset falls to the next field of that
                    ' table.
                    If value = "" And bindFld.BaseType = CESEnum_BaseType.btDate Then
                        Continue For
                    End If
                    xl_getV(value, bindFld.BaseType, False, True, CESEnum_TimeFmt.tfDefault)
                    tabName = bindTab.LocalName
                    ' kk and, in a list, the place of the row at the scan (a cross table's cell) key
                    ' the reset and the update, so the list's other rows stay.
                    keyParams.Clear()
                    keyParams.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                    If bindTab.Style = CESEnum_TabStyle.tsRowList Then
                        keyParams.SetInt(1, "rn", r - bindTab.rng.r1 + 1, False, Nothing)
                    ElseIf bindTab.Style = CESEnum_TabStyle.tsColList Then
                        keyParams.SetInt(1, "rn", c - bindTab.rng.c1 + 1, False, Nothing)
                    ElseIf bindTab.Style <> CESEnum_TabStyle.tsFree Then
                        keyParams.SetInt(1, "rn", r - bindTab.rng.r1 + 1, False, Nothing)
                        keyParams.SetInt(2, "cn", c - bindTab.rng.c1 + 1, False, Nothing)
                    End If
                    ' As in SplitBarcodeText, the first field of each table deletes the row at the
                    ' scan position and inserts it again with mark 1, and later fields only update
                    ' it.
                    If tabFlds.ContainsKey(tabName) Then
                        tabFlds(tabName) = tabFlds(tabName) & "," & bindFld.LocalName
                    Else
                        tabFlds.Add(tabName, bindFld.LocalName)
                        If bindTab.Style <> CESEnum_TabStyle.tsFree Then
                            m_oDba.DeleteTable(tabName, keyParams, Nothing, Nothing, Nothing)
                            rowParams.Clear()
                            cellParams.Clear()
                            rowParams.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                            rowParams.SetInt(1, "mark", 1, False, Nothing)
                            cellParams.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                            cellParams.SetInt(1, "mark", 1, False, Nothing)
                            If bindTab.Style = CESEnum_TabStyle.tsRowList Then
                                rowParams.SetInt(2, "rn", r - bindTab.rng.r1 + 1, False, Nothing)
                                m_oDba.InsertTable(tabName, rowParams, Nothing, Nothing, Nothing)
                            ElseIf bindTab.Style = CESEnum_TabStyle.tsColList Then
                                rowParams.SetInt(2, "rn", c - bindTab.rng.c1 + 1, False, Nothing)
                                m_oDba.InsertTable(tabName, rowParams, Nothing, Nothing, Nothing)
                            Else
                                cellParams.SetInt(2, "rn", r - bindTab.rng.r1 + 1, False, Nothing)
                                cellParams.SetInt(3, "cn", c - bindTab.rng.c1 + 1, False, Nothing)
                                m_oDba.InsertTable(tabName, cellParams, Nothing, Nothing, Nothing)
                            End If
                        End If
                    End If
                    updParams.Clear()
                    Select Case dbType_(bindFld.BaseType)
                        Case ESDataTypes.esDate
                            updParams.SetDate(0, bindFld.LocalName, CDate(value), False, Nothing)
                        Case ESDataTypes.esDouble
                            updParams.SetDouble(0, bindFld.LocalName, CDbl(value), False, Nothing)
                        Case ESDataTypes.esText
                            updParams.SetText(0, bindFld.LocalName, CStr(value), False, False, Nothing)
                    End Select
                    m_oDba.UpdateTable(tabName, updParams, keyParams, Nothing, Nothing, Nothing)
                End If
            Next
            ' The photo bind only reports its field through photoRtfId; no part is written for it.
            ' When it is unbound, photoRtfId keeps the caller's value.
            bind = fld.m_oFldIdBinds.Item(10)
            bindRtfId = bind.BindRtfId
            If bindRtfId <> 0 Then
                photoRtfId = bindRtfId
            End If
            en = tabFlds.GetEnumerator()
            fldList = ""
            While en.MoveNext()
                With en.Current
                    pubfunc.f_appItemToList(.key & ":" & .value, fldList, ";", True)
                End With
            End While
            showDataOnFlds(fldList, False, True, False, False, True)
            If NeedCalFormulas Then
                CalFormulas()
            End If
            tsNode = CType(moTpRoot.SelectSingleNode("ts"), XmlElement)
            Rules.GetRules(ruleIds, fldList, tsNode)
            If Not String.IsNullOrEmpty(ruleIds) Then
                ruleObj = New Rules
                If Not ruleObj.Rule_Apply("first", ruleIds, Nothing, thisConn, Nothing, Me, bHasOps, bExpanded, False, fld.sheetId, r, c, -1, -1) Then
                    assignErr(m_err, CStr(ruleObj.errNumber), ruleObj.errDescription, "SetIdCardInfo")
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Selects the row for kk from table "T"+tabId, using either the requested flds or all of
        ''' t.fldsList. Each returned column goes into the cell at its field's top-left position in
        ''' the sheet's cell grid. Only the current first record is read, and an empty result leaves
        ''' every cell untouched.
        ''' </summary>
        Friend Sub showData_1_(ByVal t As xlTable, Optional ByVal CallOnOpenCase As Boolean = False, Optional ByVal flds As String = "", Optional ByVal formulaFlds As String = "", Optional ByVal lockFlds As String = "", Optional ByVal callForDecode As Boolean = False, Optional ByVal isNullLock As Boolean = False, Optional ByVal isUnLock As Boolean = False)
            Dim keyParams As New cESParams
            keyParams.SetText(0, "kk", thisBook.kk, False, False, Nothing)
            Dim col As Integer
            Dim rs As IESRecordset = m_oDba.SelectTable("T" & CStr(t.tabId), CStr(IIf(Len(flds) > 0, flds, t.fldsList)), keyParams, Nothing, Nothing, Nothing)
            Dim rowArrs As ArrayList
            Dim isLock, isFormula, unLockCell As Boolean
            Dim sheetIdx As Integer
            Dim cellHash As Hashtable
            Dim fld As xlField
            Dim fldName As String
            Dim cellVal As Object
            Using rs
                If rs.eof Then
                    Return
                End If
                ' SheetId is 1-based while moArrV is 0-based, so sheet 2 uses moArrV(1). Each
                ' entry holds rows whose columns are cell Hashtables.
                sheetIdx = t.SheetId - 1
                rowArrs = CType(moArrV(sheetIdx), ArrayList)
                For col = 0 To rs.fieldCount - 1
                    fldName = rs.fieldName(col)
                    fld = t(fldName)
                    ' Columns that do not match a field of t are skipped.
                    If fld IsNot Nothing Then
                        isFormula = pubfunc.f_itemExists(fldName, formulaFlds, ",")
                        isLock = False
                        If Len(lockFlds) > 0 Then
                            isLock = pubfunc.f_itemExists(fldName, lockFlds, ",")
                        End If
                        ' unLockCell is set before the guest check below, so it depends only on
                        ' isUnLock and lockFlds.
                        unLockCell = isUnLock AndAlso Not isLock
                        ' For guest logins, any field whose LocType is nonzero is locked, whatever
                        ' lockFlds says.
                        If Not (CDbl(fld.LocType) = 0) And thisConn.loginType = CESEnum_LoginType.ltGuest Then
                            isLock = True
                        End If
                        cellVal = rs.fields(col, "")
                        ' Only the field's first cell (r1, c1) receives the value.
                        cellHash = CType(rowArrs(fld.rng.r1)(fld.rng.c1), Hashtable)
                        ProcOneCell_(cellHash, CStr(cellVal), fld, CallOnOpenCase, sheetIdx, fld.rng.r1, fld.rng.c1, isLock, False, "", 0, False, False, False, callForDecode, isNullLock, unLockCell)
                    End If
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Returns True only when the table is marked Required and the user may fill at least one
        ''' of its fields: fldsHasAuth is "*", or it lists one of the field Ids. For example,
        ''' "12,40" with a field Id 40 returns True.
        ''' </summary>
        Private Function TableRequired_(ByVal ESTab As ESRtTable, ByVal fldsHasAuth As String) As Boolean
            If Not ESTab.Required Then
                Return False
            End If
            If fldsHasAuth = "*" Then
                Return True
            End If
            Dim idx As Integer
            Dim cnt As Integer = ESTab.Fields.Count
            For idx = 0 To cnt - 1
                If pubfunc.f_itemExists(CStr(ESTab.Fields.Item(idx).Id), fldsHasAuth, ",") Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Resolves the field at the given sheet position and returns without action when there is
        ''' none. Otherwise it runs that field's TriggerAutoId list against its own table, with a
        ''' range starting at that cell passed as the limit.
        ''' </summary>
        Friend Sub MakeAutoIdByPosition(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer)
            Dim rng As xlRng
            Dim fld As xlField = GetFldWithPosition(sheetId, r1, c1)
            If fld Is Nothing Then
                Return
            End If
            rng = New xlRng
            rng.setRng(r1, c1, -1, -1, sheetId)
            MakeAutoIdOnFldChged(fld.TriggerAutoId, TryCast(fld.Parent, xlTable).LocalName, True, rng)
        End Sub

        ''' <summary>
        ''' Copies bindTabs to the local database first, because cESM reads the values from there.
        ''' It then groups the comma list "T1.a,T1.b,T2.c" into "T1:a,b;T2:c", asks cESM for the new
        ''' ids, and shows the values it returns.
        ''' </summary>
        Friend Sub MakeAutoIdOnFldChged(ByVal fldsHasAutoId As String, ByVal bindTabs As String, Optional ByVal hasMatchRng As Boolean = False, Optional ByRef rngLimit As xlRng = Nothing)
            xl_2_localDb(bindTabs, hasMatchRng, rngLimit)
            Dim tabFld(), items() As String
            Dim tabHash As Hashtable
            Dim idx As Integer
            Dim esm As cESM
            Dim autoFlds As String = ""
            tabHash = New Hashtable
            items = Split(fldsHasAutoId, ",")
            Dim newVals, key As String
            For idx = 0 To items.Length - 1
                ' Every item must contain a dot; the part before it is the table and the part
                ' after it is the field.
                tabFld = Split(items(idx), ".")
                If tabHash.ContainsKey(tabFld(0)) Then
                    tabHash(tabFld(0)) = tabHash(tabFld(0)) + "," + tabFld(1)
                Else
                    tabHash.Add(tabFld(0), tabFld(1))
                End If
            Next
            For Each key In tabHash.Keys
                pubfunc.f_appItemToList(CStr(key + ":" + tabHash(key)), autoFlds, ";", True)
            Next
            esm = New cESM
            esm.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            newVals = ""
            ' newVals starts empty and is shown only when it comes back non-empty. A failure is
            ' re-raised with cESM's number and description.
            If Not esm.CreAutoIdBeforeSave(thisBook.kk, thisBook.RtId, thisBook.wftId, thisBook.RcId, thisBook.WiId, newVals, autoFlds, 0) Then
                Err.Raise(esm.ErrNumber, Nothing, esm.ErrDescription)
            End If
            If Not String.IsNullOrEmpty(newVals) Then
                showDataOnFlds(newVals, False, True, True, False, False)
            End If
        End Sub

        ''' <summary>
        ''' Uses the same position lookup as MakeAutoIdByPosition, but runs the field's
        ''' TriggerEncode list through EncodeOnFldChged.
        ''' </summary>
        Friend Sub EncodeByPosition(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer)
            Dim rng As xlRng
            Dim fld As xlField = GetFldWithPosition(sheetId, r1, c1)
            If fld Is Nothing Then
                Return
            End If
            rng = New xlRng
            rng.setRng(r1, c1, -1, -1, sheetId)
            EncodeOnFldChged(fld.TriggerEncode, TryCast(fld.Parent, xlTable).LocalName, True, rng)
        End Sub

        ''' <summary>
        ''' Groups "table.field" items exactly as MakeAutoIdOnFldChged does, after copying bindTabs
        ''' to the local database, and then asks cESM to create barcodes for those fields.
        ''' </summary>
        Friend Sub EncodeOnFldChged(ByVal fldsHasEncode As String, ByVal bindTabs As String, Optional ByVal hasMatchRng As Boolean = False, Optional ByRef rngLimit As xlRng = Nothing)
            Dim tabFld(), items() As String
            Dim tabHash As Hashtable
            Dim idx As Integer
            Dim esm As cESM
            Dim encFlds As String = ""
            tabHash = New Hashtable
            xl_2_localDb(bindTabs, hasMatchRng, rngLimit)
            items = Split(fldsHasEncode, ",")
            Dim showFlds, key As String
            For idx = 0 To items.Length - 1
                tabFld = Split(items(idx), ".")
                If tabHash.ContainsKey(tabFld(0)) Then
                    tabHash(tabFld(0)) = tabHash(tabFld(0)) + "," + tabFld(1)
                Else
                    tabHash.Add(tabFld(0), tabFld(1))
                End If
            Next
            For Each key In tabHash.Keys
                pubfunc.f_appItemToList(CStr(key + ":" + tabHash(key)), encFlds, ";", True)
            Next
            ' The plain list is kept for the refresh, because GetFldSize rewrites encFlds in place
            ' with size suffixes.
            showFlds = encFlds
            GetFldSize(encFlds)
            esm = New cESM
            esm.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            If Not esm.CreBarcode(thisBook.kk, thisBook.RtId, thisBook.wftId, thisBook.RcId, encFlds) Then
                Err.Raise(esm.ErrNumber, Nothing, esm.ErrDescription)
            End If
            If Not String.IsNullOrEmpty(showFlds) Then
                showDataOnFlds(showFlds, False, True, False, True, False)
            End If
        End Sub

        ''' <summary>
        ''' Appends a fixed size of 300 by 300 to every field of a "tab:f1,f2;..." list. For
        ''' example, "T1:a,b" becomes "T1:a|300\300,b|300\300". Each segment must contain ":", and
        ''' each table name may appear only once because of dict.Add.
        ''' </summary>
        Private Sub GetFldSize(ByRef flds As String)
            Dim fldArr(), tabArr() As String
            Dim dict As Dictionary(Of String, String)
            Dim height As Integer
            Dim width As Integer = 300
            height = 300
            tabArr = Split(flds, ";")
            Dim ubFld As Integer
            Dim ubTab As Integer = UBound(tabArr)
            dict = New Dictionary(Of String, String)
            Dim item, fldList, tabName As String
            Dim ti, fi As Integer
            For ti = 0 To ubTab
                tabName = Split(tabArr(ti), ":")(0)
                fldList = Split(tabArr(ti), ":")(1)
                fldArr = Split(fldList, ",")
                ubFld = UBound(fldArr)
                fldList = ""
                For fi = 0 To ubFld
                    item = fldArr(fi) & "|" & CStr(width) & "\" & CStr(height)
                    pubfunc.f_appItemToList(item, fldList, ",", True)
                Next
                dict.Add(tabName, fldList)
            Next
            If dict.Count > 0 Then
                ' PubWeb.joinHash rebuilds the list with ";" between tables and ":" after each
                ' table name.
                flds = PubWeb.joinHash(dict, ";", ":", True)
            Else
                flds = ""
            End If
        End Sub

        ''' <summary>
        ''' Loads the Rt_FillProp row for this template and workflow (TId) into m_oFillProp. The
        ''' first five columns are read by position and TId by name. When no row exists, m_oFillProp
        ''' is left unchanged.
        ''' </summary>
        Private Sub Case_FillPropFromLocal1_()
            Dim keyParams As New cESParams
            keyParams.SetText(0, "rtId", thisBook.RtId, False, False, Nothing)
            keyParams.SetInt(1, "TId", thisBook.wftId, False, Nothing)
            Dim rs As IESRecordset = m_oDba.SelectTable("Rt_FillProp", "*", keyParams, Nothing, Nothing, Nothing)
            Using rs
                If rs.eof Then
                    Return
                End If
                m_oFillProp.rtId = CStr(rs.fields(0))
                m_oFillProp.fldsHasAuth = CStr(rs.fields(1))
                m_oFillProp.fldsHasAutoIdBefsave = CStr(rs.fields(2))
                m_oFillProp.IndexSpec = CStr(rs.fields(3))
                m_oFillProp.fldIdsHasAutoIdBeforeSave = CStr(rs.fields(4))
                m_oFillProp.tId = CInt(rs.fields("TId"))
            End Using
        End Sub

        ''' <summary>
        ''' errNumber must be numeric text for CInt. The description is replaced, while the new
        ''' source is combined with the existing Source through PubWeb.push, so nested callers add
        ''' to one trail.
        ''' </summary>
        Private Sub assignErr(ByRef info As ErrInfo, ByVal errNumber As String, ByVal errPara As String, Optional ByVal errSource As String = "")
            info.Number = CInt(errNumber)
            info.Description = errPara
            info.Source = PubWeb.push(errSource, info.Source)
        End Sub

        ''' <summary>
        ''' Builds report case files only when the template's Prop.SaveFile is set; otherwise it
        ''' returns "". On a failure it sets err and exits, which returns Nothing. Without saveCase,
        ''' it returns the last attached rule name, or Nothing when no rule attaches a form.
        ''' </summary>
        Public Function CreateRcFile(ByVal rootPath As String, ByVal saveCase As Boolean, ByRef err As String, ByVal ruleIds As String) As String
            Dim ruleName As String = Nothing
            Dim casePic As ESCasePic
            Dim tmp As cTmp
            Dim tmpRepo As cTmpRepo
            Dim tmpFile, caseName As String
            ' The temporary folder name appends DateAndTime.Timer and Rnd() to rootPath.
            Dim tmpPath As String = rootPath & "\" & CStr(DateAndTime.Timer) & CStr(Rnd())
            tmpFile = ""
            tmpRepo = New cTmpRepo
            tmpRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            tmp = tmpRepo.GetOne(thisBook.RtId, CESEnum_KeyName.knId, False)
            casePic = New ESCasePic
            casePic.Connect(thisConn.m_stateForEsCore3, "", "")
            caseName = ""
            If tmp.Prop.SaveFile Then
                ' The template file is fetched into tmpPath first, because every _CreateRepCase
                ' call below works from it.
                If Not tmpRepo.GetTmpFile(thisBook.RtId, tmpPath, tmpFile, CType(tmp.FileFormat, CESEnum_fileFormat), True) Then
                    err = tmpRepo.ErrDescription
                    Exit Function
                End If
                Dim filterRule As New CESType_FilterRule
                filterRule.rtIds = thisBook.RtId
                filterRule.Ids = ruleIds
                filterRule.RuleType = CStr(6)
                ' With saveCase the rule ops are "0,1"; otherwise the op is the numeric value of
                ' esPrint. The workflow filter is added only when wftId is positive.
                filterRule.Op = CStr(IIf(saveCase, CStr(0) & "," & CStr(1), Enum_esRuleOp.esPrint))
                If thisBook.wftId > 0 Then
                    filterRule.wftId = thisBook.wftId
                End If
                Dim ruleList As cRuleInsDTs = SimpleQry.GetRulesMail(filterRule, thisConn.m_stateForEsCore3)
                For Each ruleIns As cRuleInsDT In ruleList
                    ' Only rules that attach a form produce a case. A rule with no AttShowRtfIds
                    ' also gives the case its name, and when saveCase is off that file is recorded
                    ' with SaveRcFile_.
                    If Not ruleIns.AttForm Then
                        Continue For
                    End If
                    ruleName = ruleIns.RuleName
                    If Not _CreateRepCase(rootPath, tmpPath, ruleIns.AttShowRtfIds, ruleName, err) Then
                        Exit Function
                    End If
                    If String.IsNullOrEmpty(ruleIns.AttShowRtfIds) Then
                        caseName = ruleName
                        If Not saveCase Then
                            casePic.SaveRcFile_(thisBook.RtId, thisBook.RcId, caseName)
                        End If
                    End If
                Next
                If Not saveCase Then
                    Return ruleName
                End If
                ' When saving and no rule named a case, one default case is created under the
                ' template name with no field filter.
                If String.IsNullOrEmpty(caseName) Then
                    caseName = tmp.Name
                    If Not _CreateRepCase(rootPath, tmpPath, "", caseName, err) Then
                        Exit Function
                    End If
                End If
            End If
            Return caseName
        End Function

    End Class

End Namespace
