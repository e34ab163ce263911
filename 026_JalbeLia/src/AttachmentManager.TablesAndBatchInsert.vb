' Loads a case's fill-in layout and turns its cached table definitions into in-memory XlTable and
' XlField descriptions, then writes the sheet values those tables cover back into case database
' tables. InitTables must run first: it fills _applyState through LoadTableMeta, expands each
' cached table into one or more XlTables with BuildXlTable, and fills _tables, which every save
' path reads. SaveAllTables owns the transaction and calls SaveTableRows for each table.
' SaveTableRows clears the case's old rows, collects values per field and sends them to
' InsertRowsBatch or InsertCrossCells. _applyState.TableName acts as a comma list of field ids,
' with "*" meaning all, and _applyState.Sql as a list of ids excluded from not-null checks.
Imports ObtaTor
Imports CoDBCommonLib

Partial Friend Class AttachmentManager
    Inherits BookBase

#Disable Warning IDE0044 ' Add readonly modifier
#Enable Warning IDE0044 ' Add readonly modifier


#Region "加载"

    ''' <summary>
    ''' Reads the first Rt_FillProp row that matches this RtId and WorkflowId into _applyState.
    ''' Later code depends on _applyState.TableName and _applyState.Sql, so this has to run before
    ''' tables are built or triggers are loaded.
    ''' </summary>
    Private Sub LoadTableMeta()
        Dim oParams = New CLDBCommon.cESParams()
        oParams.SetText(0, "rtId", RtId)
        oParams.SetInt(1, "TId", WorkflowId)

        Using rd As CLDBCommon.IESRecordset = CaseDatabase.SelectTable("Rt_FillProp", "*", oParams)
            ' With no matching row, _applyState keeps whatever it held before, and nothing is
            ' reset.
            If rd.eof Then
                Return
            End If

            ' The first six columns are read by position, so the column order of Rt_FillProp must
            ' stay as is. TId and FldsBase64 are read by name.
            _applyState.KeyName = rd.Fields(0)
            _applyState.TableName = rd.Fields(1)
            _applyState.Prefix = rd.Fields(2)
            _applyState.Suffix = rd.Fields(3)
            _applyState.Sql = rd.Fields(4)
            _applyState.Text = rd.Fields(5)
            _applyState.Index = rd.Fields("TId")
            _applyState.Tag = rd.Fields("FldsBase64")
        End Using
    End Sub

    ''' <summary>
    ''' Builds _tables from the cached definitions of RtId and then loads the triggers. It returns
    ''' False and reports the error under "initTables" if any step raises. _tables is only added to
    ''' here, so a second call appends a second copy of each table.
    ''' </summary>
    Friend Function InitTables() As Boolean
        On Error GoTo L1

        LoadTableMeta()

        RtTables = RtTableCache.GetTables(RtId)

        With RtTables
            Dim oTable As XlTable = Nothing
            Dim i As Integer
            For i = 0 To .Count - 1
                Dim oESTab As ESRtTable = .Item(i)

                ' A non-cross table becomes exactly one XlTable. headMark -1 makes BuildXlTable
                ' skip the HeadMark filter.
                If oESTab.Style <> CESEnum_TabStyle.ESCROSSTABLE Then
                    oTable = New XlTable()
                    BuildXlTable(oTable, oESTab, -1)
                    _tables.Add(oTable)

                Else
                    ' A cross table is split into three XlTables in the order headMark 1, 2, 0.
                    ' Each part holds only the fields whose HeadMark matches, so one cross
                    ' definition adds three entries to _tables.
                    Dim SubVals As String() = Split("1,2,0", ",")

                    Dim k As Integer
                    For k = 0 To UBound(SubVals)
                        oTable = New XlTable()

                        BuildXlTable(oTable, oESTab, CInt(SubVals(k)))
                        _tables.Add(oTable)
                    Next
                End If
            Next

            .HasSpecialFld(PendingRefresh, _hasLinkFld, LockTrackingEnabled, _specialFldIds, AutoSaveFlag, _fieldIdList, _hasFillPrompts)
        End With

        ' Both trigger loaders receive _applyState.TableName, so LoadTableMeta must already have
        ' run.
        LoadAutoIdTriggers(_applyState.TableName)
        LoadBindingTriggers(_applyState.TableName)

        InitTables = True
L0:
        Exit Function
' Resume L0 clears the error state and leaves through Exit Function with the False result already
' set.
L1:
        InitTables = False
        ErrorControl.AssignErr(ErrorReporter, Err.Number, Err.Description & "", "initTables")
        Resume L0
    End Function

    ''' <summary>
    ''' A table counts as required only when its definition is Required and either TableName is "*"
    ''' or at least one of its field ids appears in the TableName list. For example, with TableName
    ''' "4,9", a required table holding field 9 is required and one holding fields 1 and 2 is not.
    ''' </summary>
    Private Function IsTableRequired(ByVal b As ESRtTable) As Boolean
        Dim i As Integer, iCnt As Integer

        If b.Required Then
            If _applyState.TableName <> "*"c Then
                iCnt = b.Fields.Count
                For i = 0 To iCnt - 1
                    If PubFunc.ItemExists(CStr(b.Fields.Item(i).Id), _applyState.TableName, ",") Then Return True
                Next

                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Copies one table definition and its fields into localTab. For a cross table it keeps only
    ''' the fields whose HeadMark equals headMark. It also works out the bounding cell range of the
    ''' kept fields.
    ''' </summary>
    Private Sub BuildXlTable(ByVal localTab As XlTable, ByVal [lib] As ESRtTable, Optional ByVal headMark As Integer = -1)
        Dim bIsFmt As Boolean
        bIsFmt = ([lib].Style = CESEnum_TabStyle.ESCROSSTABLE)

        Dim rf As Integer = 0, cf As Integer = 0, rt As Integer = 0, ct As Integer = 0
        Dim fldsList As String = ""
        Dim oField As XlField
        Dim iCnt As Integer
        With [lib]
            localTab.TabId = .Id
            localTab.TabName = .Name
            localTab.SheetId = .SheetId
            localTab.Created = .Created
            localTab.Required = IsTableRequired([lib])
            If bIsFmt Then
                ' Only cross parts get a LocalName here, for example table 12 with headMark 1
                ' becomes "T12_1". Other tables keep whatever LocalName XlTable has by default.
                localTab.LocalName = "T" & .Id & "_" & headMark
            End If

            ' For a cross table, part 0 keeps the cross style, part 1 is treated as a row-repeat
            ' table and part 2 as a column-repeat table. Non-cross tables keep their own style.
            If Not bIsFmt Or headMark = 0 Then
                localTab.Style = .Style
            Else
                localTab.Style = CType(IIf(headMark = 1, CESEnum_TabStyle.ESREPEATTABLEATROW, CESEnum_TabStyle.ESREPEATTABLEATCOL), CESEnum_TabStyle)
            End If

            ' IsCross is True for all three cross parts, even though only part 0 keeps the cross
            ' Style.
            localTab.IsCross = (.Style = CESEnum_TabStyle.ESCROSSTABLE)
            localTab.ExtRightward = .ExtRightward
            localTab.extDownward = .ExtDownward

            Dim i As Integer
            iCnt = .Fields.Count
            Dim oFld2Bar As ESStd2dBarCodeRepo = Nothing
            For i = 0 To iCnt - 1
                Dim oFld As ESRtField = .Fields.Item(i)
                If bIsFmt Then
                    If oFld.HeadMark <> headMark Then Continue For
                End If

                oField = New XlField()
                oField.parent = localTab
                oField.fldId = oFld.Id
                oField.fldName = oFld.Name
                oField.localName = "F" & oFld.Id
                oField.baseType = oFld.BaseType

                oField.headMark = oFld.HeadMark

                ' The not-null rule is decided per field against the TableName list. The condition
                ' spec is copied only when the field ends up not-null, but the Distinct flag is
                ' always copied.
                oField.notNull = IsFieldNotNull([lib].Fields.Item(i), _applyState.TableName)
                If oField.notNull Then
                    oField.notNullCondSpec = oFld.NotNullCond.Spec
                End If
                oField.notNullCondDistinct = oFld.NotNullCond.Distinct
                oField.m_oFldStdList = oFld.FldStdList
                oField.m_oFldIdBinds = oFld.FldIdBinds
                oField.notNullPrompt = oFld.Prompt
                oField.fillPrompt = oFld.FillPrompt
                oField.m_oFldLinks = oFld.FldLinks
                oField.OpCondSpecLinkRt = oFld.OpCondSpecLinkRt

                oField.LinkType = oFld.LinkType

                ' This parses as (LinkType 1 or 2) OrElse LinkType is Url. In those cases the link
                ' details come from the first FldLinks entry only, which therefore must exist.
                If oFld.LinkType > 0 AndAlso oFld.LinkType < 3 OrElse oFld.LinkType = Enum_LinkType.ESFldLinksRt_Url Then
                    With oFld.FldLinks.Item(0)
                        oField.linkRtId = .LinkRtId
                        oField.linkRtName = .LinkRtName
                        oField.linkUrl = .LinkToUrl
                        oField.linkPara = .LinkPara
                        oField.linkEditMode = CInt(.LinkEditMode)
                        oField.LinkIgnoreFill = .LinkIgnoreFill
                        oField.LinkCheckAuth = .CheckAuth
                        oField.LinkCloseOriCase = .CloseOriCase

                        oField.LinkSaveOriCase = .SaveOriCase
                    End With
                End If

                oField.StdType = oFld.StdType
                oField.opCondSpec = oFld.OpCondSpec
                oField.filterNoMatch = oFld.FilterNoMatch
                oField.TreeSeparateFill = oFld.TreeSeparateFill
                oField.StdFilter = oFld.StdFilter
                oField.StdFilterSpec = oFld.StdFilterSpec
                oField.StdMia = oFld.StdMia
                oField.ListFill = oFld.ListFill
                oField.multiSel = oFld.MultiSel
                oField.listGrpSpec = oFld.ListGrpSpec
                oField.stdName = oFld.StdName
                oField.CheckDescendant = oFld.CheckDescendant

                ' Tree return type and node sorting come from the first standard-list entry, and
                ' only if the list has one.
                With oFld.FldStdList
                    If .Count > 0 Then
                        oField.treeRtnType = .Item(0).TreeRtnType
                        oField.SortByNode = .Item(0).SortByNode
                    End If
                End With


                oField.isUrl = oFld.IsUrl
                oField.is2dBarcode = oFld.Is2dBarcode
                oField.isSignature = oFld.IsSignature
                ' The barcode repository is created and connected once, on the first barcode field
                ' of this table, and reused for later barcode fields in the same call.
                If oFld.Is2dBarcode Then
                    If oFld2Bar Is Nothing Then
                        oFld2Bar = New ESStd2dBarCodeRepo()
                        oFld2Bar.Connect(AppState.ConnState, "", "")
                    End If

                    Dim oStdBar As ESStd2dBarCode = oFld2Bar.GetOne(oFld.StdId)
                    oField.fld2dBarcodeType = oStdBar.CodeType
                End If

                oField.NoClear = oFld.NoClear
                oField.isMerge = oFld.IsMerge
                oField.MergeDependFld = oFld.MergeDependFld
                oField.FldSpecial = oFld.FldSpecial

                ' _hasNoClearFld is only ever set to True here, never cleared, so it records
                ' whether any built field so far had NoClear.
                If oFld.NoClear Then _hasNoClearFld = True

                oField.InputFingerPrint = oFld.InputFingerPrint
                oField.RtnTypeOnFpMatched = oFld.RtnTypeOnFpMatched
                oField.RtnOnFpMatched = oFld.RtnOnFpMatched
                oField.RtnOnFpMatchFail = oFld.RtnOnFpMatchFail
                oField.ScopeOfFpMatch = oFld.ScopeOfFpMatch
                oField.RtfIdForFpMatch = oFld.RtfIdForFpMatch
                oField.FldMeanForFpMatch = oFld.FldMeanForFpMatch

                oField.FileSizeLimit = oFld.FileSizeLimit
                oField.FileExt = oFld.FileExt
                oField.TimeFmt = oFld.TimeFmt
                oField.AutoCompress = oFld.AutoCompress

                ' ViewOnly is passed as ResolveCtlType's bIsFmt, so in view-only mode every field
                ' gets ESNOVALUE.
                oField.ctlType = ResolveCtlType(oFld.StdType, oFld.BaseType, ViewOnly)
                oField.stdObject = Nothing

                oField.Level = oFld.L
                oField.sheetId = oFld.SheetId

                oField.locType = oFld.LocType

                oField.IsMulti = (oFld.SpecialBaseType = CESEnum_SpecialBaseType.MultiFile)
                oField.IgnoreChar = oFld.IgnoreChar
                oField.DateAutoPopup = oFld.DateAutoPopup
                oField.PropBinds = oFld.PropBinds

                oField.initRng(oFld.Rf, oFld.Cf, oFld.Rt, oFld.Ct)
                ' rf and cf keep the smallest start row and column, and 0 means "not set yet". rt
                ' and ct keep the largest end. For example, fields at rows 5–5 and 3–7 give a
                ' table range with rows 3–7.
                If rf = 0 OrElse oFld.Rf < rf Then
                    rf = oFld.Rf
                End If
                If cf = 0 OrElse oFld.Cf < cf Then
                    cf = oFld.Cf
                End If
                If oFld.Rt > rt Then
                    rt = oFld.Rt
                End If
                If oFld.Ct > ct Then
                    ct = oFld.Ct
                End If

                localTab.AddFld(oField)
                ' FldsList ends up as the kept fields' local names joined by commas, for example
                ' "F12,F15".
                PubFunc.AppItemToList(oField.localName, fldsList, ",", False)
            Next
        End With
        localTab.FldsList = fldsList

        ' If no field passed the HeadMark filter, the table range stays 0,0,0,0.
        localTab.initRng(rf, cf, rt, ct)
    End Sub

    ''' <summary>
    ''' A field is not-null when it is NotNull and not an identity, and its id is neither in
    ''' _applyState.Sql nor missing from subFields (unless subFields is "*"). A non-identity primary
    ''' key is forced to not-null whatever the earlier checks gave.
    ''' </summary>
    Private Function IsFieldNotNull(ByRef cf As ESRtField, ByVal subFields As String) As Boolean
        Dim bAllow As Boolean = cf.NotNull And Not cf.IsIdentity
        If bAllow AndAlso PubFunc.ItemExists(cf.Id, _applyState.Sql, ",") Then
            bAllow = False
        End If
        If bAllow AndAlso subFields <> "*"c AndAlso Not PubFunc.ItemExists(cf.Id, subFields, ",") Then
            bAllow = False
        End If

        ' For example, field 7 with NotNull set and Sql "7,9" is cleared first, but is set back to
        ' True if it is also a non-identity primary key.
        If cf.IsPk And Not cf.IsIdentity Then bAllow = True

        Return bAllow
    End Function

    ''' <summary>
    ''' Maps a field's standard type and base type to a control type. The order of the checks
    ''' decides which control type wins.
    ''' </summary>
    Private Function ResolveCtlType(ByVal stdType As CESEnum_StdType, ByVal baseType As CESEnum_BaseType, ByVal bIsFmt As Boolean) As CESxlEnum_ctlType
        If bIsFmt Then
            Return CESxlEnum_ctlType.ESNOVALUE
        End If

        ' These four standard types are cast straight across, so they rely on each value being the
        ' same number in CESxlEnum_ctlType.
        If stdType = CESEnum_StdType.ESCASCADERADIO OrElse stdType = CESEnum_StdType.ESTREECHECK _
                OrElse stdType = CESEnum_StdType.ESTREERADIO _
                OrElse stdType = CESEnum_StdType.ESLISTFILL Then
            Return CType(stdType, CESxlEnum_ctlType)
        ElseIf baseType = CESEnum_BaseType.ESFILE Then
            Return CESxlEnum_ctlType.ESFILECTL
        ElseIf baseType = CESEnum_BaseType.ESMEDIA Then
            Return CESxlEnum_ctlType.ESMEDIACTL
        ElseIf baseType = CESEnum_BaseType.ESLONGSTRING AndAlso stdType <> CESEnum_StdType.ESJSONFILL AndAlso stdType <> CESEnum_StdType.ESLOCFILL Then
            Return CESxlEnum_ctlType.ESREMOTEEXPEND
        ElseIf stdType = CESEnum_StdType.ESFINGERPRINTINPUT Then
            Return CType(stdType, CESxlEnum_ctlType)
        ElseIf stdType = CESEnum_StdType.ESLOCFILL Then
            Return CESxlEnum_ctlType.ESLOCCONTROL
        ElseIf stdType = CESEnum_StdType.ESJSONFILL Then
            Return CESxlEnum_ctlType.ESJsonObjctl
        Else
            Return CESxlEnum_ctlType.ESNORMAL
        End If
    End Function
#End Region

#Region "Xl->本地库，数据导入数据库，即Check In"

    ''' <summary>
    ''' Writes every table with Status set into the case database, inside one transaction unless the
    ''' caller already has one open. Cross tables are written in a second pass after all others.
    ''' When _tables is empty it returns False without touching the database.
    ''' </summary>
    Friend Function SaveAllTables(Optional ByVal bForDownload As Boolean = False, Optional ByVal bCheckFileToTemp As Boolean = False) As Boolean
        On Error GoTo L1
        Dim bTransOuter As Boolean

        Dim iCnt As Integer = _tables.Count()
        If iCnt <> 0 Then

            ' Fill-prompt cell styles are cleared before values are read. They are restored at L0,
            ' which every exit path passes through.
            CalcEngine.ClearStyleOfFillPromptCell_All()

            ' The transaction is begun only if none is open. Later, only that case commits or
            ' rolls back, so a caller's outer transaction is left to the caller.
            bTransOuter = CaseDatabase.inTrans
            If Not bTransOuter Then CaseDatabase.BeginTrans()

            Dim i As Integer
            ' _tables is indexed from 1 here.
            For i = 1 To iCnt
                Dim oTable = _tables.Item(i)
                If oTable.Status Then
                    If oTable.Style = CESEnum_TabStyle.ESCROSSTABLE Then
                        Continue For
                    ElseIf oTable.Style = CESEnum_TabStyle.ESFLATTABLE Then
                        If Not SaveTableRows(oTable, "", bCheckFileToTemp) Then GoTo L2
                    Else
                        If bForDownload Then
                            Continue For
                        End If
                        ' Repeat tables are saved in this pass only if IsSmallTable accepts them.
                        ' They are skipped entirely when saving for download.
                        If IsSmallTable(oTable) = False Then Continue For

                        If Not SaveTableRows(oTable, , , , , bCheckFileToTemp) Then GoTo L2
                    End If
                End If
            Next

            ' Cross tables are written only when IsRowCountWithinLimit allows it and not for
            ' downloads. When the limit check fails, the first pass is still committed without
            ' them.
            If IsRowCountWithinLimit() Then
                '趟入十字表
                For i = 1 To iCnt
                    Dim oTable = _tables.Item(i)
                    If oTable.Status Then
                        If Not bForDownload AndAlso oTable.Style = CESEnum_TabStyle.ESCROSSTABLE Then
                            If Not SaveTableRows(oTable, "", False, Nothing, False, False) Then GoTo L2
                        End If
                    End If
                Next
            End If

            If Not bTransOuter AndAlso CaseDatabase.inTrans Then CaseDatabase.CommitTrans()
            SaveAllTables = True
        End If
L0:
        CalcEngine.SetStyleOfFillPromptCell_All()
        Exit Function
L1:
        SaveAllTables = False
        ErrorControl.AssignErr(ErrorReporter, Err.Number, Err.Description & "", "xl_2_localDb")
        If Not bTransOuter AndAlso CaseDatabase.inTrans Then CaseDatabase.RollbackTrans()
        Resume L0
' L2 is taken when SaveTableRows reports failure rather than raising. It rolls back the
' transaction this method began and then restores styles at L0.
L2:
        SaveAllTables = False
        If Not bTransOuter AndAlso CaseDatabase.inTrans Then CaseDatabase.RollbackTrans()
        GoTo L0
    End Function

    '将Xl对象的数据趟入数据库。包括多行表、十字表
    Friend Function SaveTableRows(Optional ByRef oTable As XlTable = Nothing, Optional ByVal subFields As String = "",
                        Optional ByVal bCheckFileToTemp As Boolean = False, Optional ByRef specRng As CellRange = Nothing,
                        Optional ByVal bXlToDbLineByLine As Boolean = False, Optional ByVal CheckCellExtend As Boolean = False) As Boolean
        ' Replaces the case's rows in oTable.LocalName with the current sheet values. With
        ' subFields empty it uses every field. Otherwise it uses only the comma-listed local
        ' names, in list order. It returns True on success and False after reporting an exception.
        Dim subVals As String()
        Dim vals As Object(,)
        Dim oParams As CLDBCommon.cESParams
        Dim i, j, iStart, iFldCnt As Integer

        Try
            Dim originalTable As String = oTable.LocalName

            oParams = New CLDBCommon.cESParams()
            oParams.SetText(0, "kk", _caseKey)
            ' The delete is filtered by the kk parameter set to the case key, so only this case's
            ' old rows are removed before the insert.
            CaseDatabase.DeleteTable(originalTable, oParams)

            subVals = Nothing

            Dim allFields As Boolean
            If Len(subFields) = 0 Then
                allFields = True
                iFldCnt = oTable.FieldCount
            Else
                allFields = False
                subVals = Split(subFields, ",")
                iFldCnt = UBound(subVals) + 1
            End If

            vals = Nothing
            If iFldCnt > 0 Then
                Dim bIsCheck As Boolean
                ' The arrays are sized from the count taken above, and slot 0 is not used. With
                ' allFields, iFldCnt is then switched to FieldNum for the loop.
                Dim fldNames(iFldCnt) As Object
                Dim fldTypes(iFldCnt) As Object
                iStart = CInt(IIf(oTable.Style <> CESEnum_TabStyle.ESCROSSTABLE, 2, 3))
                If allFields Then
                    iFldCnt = oTable.FieldNum
                End If
                Dim j0 As Integer = 0
                For j = 1 To iFldCnt
                    Dim oFld As XlField
                    If allFields Then
                        oFld = oTable(j)
                    Else
                        oFld = oTable(subVals(j - 1))
                    End If

                    ' A missing field, either an index past the end or a name not in the table,
                    ' raises error R28600 and ends up in the Catch.
                    If oFld Is Nothing Then Err.Raise(-1, , ResourceText.GetText("R28600"))

                    ' Only fields with Status get a slot, numbered consecutively by j0. For
                    ' example, with fields 1 to 3 where field 2 has Status off, slots 1 and 2 hold
                    ' fields 1 and 3.
                    If oFld.Status Then
                        j0 = j0 + 1
                        bIsCheck = oFld.BaseType = CESEnum_BaseType.ESCHECK
                        FillColumnValues(oFld, fldNames, fldTypes, j0, bCheckFileToTemp, specRng, oTable.Style, bIsCheck, CheckCellExtend)
                    End If
                Next

                If oTable.Style <> CESEnum_TabStyle.ESCROSSTABLE Then
                    InsertRowsBatch(fldNames, fldTypes, oTable, subFields, bCheckFileToTemp, specRng, bXlToDbLineByLine)
                Else
                    ' A cross body table is written from slot 1 and field 1 only: the first
                    ' collected value block and the table's first field.
                    InsertCrossCells(originalTable, fldNames(1), oTable(1), CaseDatabase, bXlToDbLineByLine)
                End If

                ' ifnull makes MaxRn 0 when the case has no rows left. The query reuses oParams,
                ' whose only parameter is still kk.
                Dim maxRnSql As String = "select ifnull(max(rn),0) as maxRn from " & originalTable & " where kk=?"
                Using rd As CLDBCommon.IESRecordset = CaseDatabase.ExecQuery(maxRnSql, oParams)
                    oTable.MaxRn = rd.Fields(0, 0)
                End Using

                ConvertPicturesToBase64(oTable, subFields)
            End If
            Return True
        Catch ex As Exception
            ErrorReporter.SetError(ex, -1)
        End Try
    End Function

    ''' <summary>
    ''' Writes a flat or repeat table's collected values into the local database in one batch call,
    ''' starting at offset iStart along the repeat axis.
    ''' </summary>
    Private Sub InsertRowsBatch(ByRef fldNames As Object(), ByRef fldTypes As Object(), ByVal oTab As XlTable, Optional ByVal subFields As String = "", Optional ByVal bCheckFileToTemp As Boolean = False, Optional ByRef specRng As CellRange = Nothing, Optional ByVal bXlToDbLineByLine As Boolean = False)
        ' The range is cloned so that narrowing it never changes oTab.Rng, which is still needed
        ' below to work out the offset.
        Dim rng As CellRange = oTab.Rng.Clone()
        ' The range is narrowed only when bCheckFileToTemp is True and specRng is set. On the same sheet, the range is
        ' cut to its overlap with specRng along the repeat axis only: rows for row-repeat tables,
        ' columns for column-repeat tables.
        If bCheckFileToTemp AndAlso specRng IsNot Nothing AndAlso specRng.sheetIdx = rng.sheetIdx Then
            If oTab.Style = CESEnum_TabStyle.ESREPEATTABLEATROW Then
                rng.r1 = ArrayHelper.MaxOf(specRng.r1, rng.r1)
                rng.r2 = ArrayHelper.MinOf(specRng.r2, rng.r2)
            ElseIf oTab.Style = CESEnum_TabStyle.ESREPEATTABLEATCOL Then
                rng.c1 = ArrayHelper.MaxOf(specRng.c1, rng.c1)
                rng.c2 = ArrayHelper.MinOf(specRng.c2, rng.c2)
            End If
        End If

        Dim subVals As String()
        subVals = Nothing

        Dim iStart As Integer

        Dim iFldCnt As Integer
        iFldCnt = UBound(fldNames)

        Dim allFields As Boolean
        Dim iCnt As Integer
        If Len(subFields) = 0 Then
            iCnt = oTab.FieldNum
            allFields = True
        Else
            subVals = Split(subFields, ",")
            iCnt = UBound(subVals) + 1
        End If

        ' iStart is how far the narrowed range starts past the table's own start. For example,
        ' table rows 10–30 narrowed to 15–20 give 5. Without narrowing it is 0.
        If bCheckFileToTemp Then
            iStart = CInt(IIf(oTab.Style = CESEnum_TabStyle.ESREPEATTABLEATROW, rng.r1 - oTab.Rng.r1, rng.c1 - oTab.Rng.c1))
        Else
            iStart = 0
        End If

        Dim db As cDBAccessorCreator
        Dim dbLocal As IDBAccessor

        db = New cDBAccessorCreator

        dbLocal = db.CreateAccessor_Local(LocalDbName)

        Dim allFldNames As String = ""
        Dim allFldTypes As String = ""
        Dim i As Integer

        ' Builds matching comma lists of local names and data types for fields with Status, in the
        ' same order SaveTableRows used to fill the value slots.
        For i = 1 To iCnt
            Dim xlField As XlField
            If allFields Then
                xlField = oTab(i)
            Else
                xlField = oTab(subVals(i - 1))
            End If

            If xlField Is Nothing Then Err.Raise(-1, , ResourceText.GetText("R28600"))
            If xlField.Status Then
                PubFunc.AppItemToList(xlField.localName, allFldNames, ",", True)
                PubFunc.AppItemToList(CType(ToDataType(xlField.BaseType), String), allFldTypes, ",", True)
            End If
        Next

        ' The insert and the commit after it run on a new local accessor opened on LocalDbName,
        ' not on CaseDatabase.
        dbLocal.BatchInsertForExcel(oTab.LocalName, oTab.Style, allFldNames, allFldTypes, _caseKey, iStart, fldNames, fldTypes, bXlToDbLineByLine)

        '事务提交！
        dbLocal.CommitTrans()
    End Sub


    ''' <summary>
    ''' Writes one cross-table value block cell by cell, with its row as rn and its column as cn,
    ''' into tableName under the case key. It inserts once at the end and commits on the given
    ''' accessor.
    ''' </summary>
    Private Sub InsertCrossCells(ByVal tableName As String, ByRef vals As Object, ByRef oFld As XlField, ByVal db As CLDBCommon.IDBAccessor, Optional bXlToDbLineByLine As Boolean = False)
        Dim bCheckOK As Boolean
        Dim j As Integer
        Dim dataType As CLDBCommon.ESDataTypes = ToDataType(oFld.BaseType)
        Dim iCnt As Integer
        Dim k As Integer = 1
        Dim dim2 As Integer = UBound(vals, 1)
        Dim dim3 As Integer = UBound(vals, 2)

        Dim params1 As CLDBCommon.cESParams
        params1 = New CLDBCommon.cESParams()

        Dim i As Integer
        Dim val As Object
        For i = 1 To dim2
            For j = 1 To dim3
                bCheckOK = True
                val = vals(i, j)
                ' NormalizeCellValue may change val and clear bCheckOK. Only cells where bCheckOK
                ' ends up False are put into params1, and k counts them.
                NormalizeCellValue(val, oFld.BaseType, bCheckOK)

                If Not bCheckOK Then
                    params1.SetText(0, "kk", _caseKey)
                    params1.SetInt(1, "rn", i)
                    params1.SetInt(2, "cn", j)

                    DBHelper.SetColObject(params1, oFld.LocalName, val, dataType, False, Nothing, False, 3)
                    k = k + 1
                End If
            Next
        Next

        ' When no cell was added and line-by-line mode is on, only kk is set and k is bumped, so
        ' an insert still runs.
        If k = 1 Then
            If bXlToDbLineByLine Then
                params1.SetText(0, "kk", _caseKey)
                k = k + 1
            End If
        End If

        iCnt = k - 1

        ' With nothing added and line-by-line mode off, no insert and no commit happen.
        If iCnt > 0 Then
            db.InsertTable(tableName, params1)
            db.CommitTrans()
        End If
    End Sub

    ''' <summary>
    ''' Batch-inserts a table's values into a remote table named "S" + session id + "_" + LocalName,
    ''' using every field with Status from offset 0. If the remote batch call or commit throws, it
    ''' falls back to a row-by-row insert through an accessor from DBHelper.CreateDba.
    ''' </summary>
    Private Sub BatchInsertTable(ByRef fldNames As Object(), ByRef fldTypes As Object(), ByVal oTab As XlTable)
        Dim subVals As String()

        Dim sessionId As String = "S" & AppState.ConnState.loginInfo.sesId
        Dim tbName As String = sessionId & "_" & oTab.LocalName
        Dim rng As CellRange = oTab.Rng.Clone()
        subVals = Nothing

        Dim dim2 As Integer = UBound(fldNames, 1)

        Dim iCnt As Integer
        iCnt = oTab.FieldNum

        Dim sFields As String = ""
        Dim sTypes As String = ""

        Dim i As Integer
        For i = 1 To iCnt
            Dim xlField As XlField = oTab(i)

            If xlField Is Nothing Then Err.Raise(-1, , ResourceText.GetText("R28600"))
            If xlField.Status Then
                PubFunc.AppItemToList(xlField.localName, sFields, ",", True)
                PubFunc.AppItemToList(CType(ToDataType(xlField.BaseType), String), sTypes, ",", True)
            End If
        Next

        Dim db As cDBAccessorCreator = New cDBAccessorCreator()
        Dim dbRemote As IDBAccessor = db.CreateAccessor(AppState.ConnState.server, AppState.ConnState.port, AppState.ConnState.db, AppState.ConnState.token, AppState.ConnState.dbmsType, AppState.ConnState.dbDriverType, AppState.ConnState.isLocal <> 0, False, AppState.ConnState.loginInfo.sesId)

        Try
            dbRemote.BatchInsertForExcel(tbName, oTab.Style, sFields, sTypes, _caseKey, 0, fldNames, fldTypes, False)

            dbRemote.CommitTrans()
        Catch ex As Exception
            Dim dbLocal As CLDBCommon.IDBAccessor = DBHelper.CreateDba(AppState.ConnState)
            InsertRowsPerRow(tbName, fldNames, fldTypes, oTab, dbLocal)
        End Try
    End Sub


    ''' <summary>
    ''' Inserts repeat-table values one repeat position at a time, sending them in chunks of about
    ''' 20000 values. Each row sets kk and rn=j, and then the values of the fields with Status go
    ''' into params1 from index 2 onward.
    ''' </summary>
    Private Sub InsertRowsPerRow(ByVal tplName As String, ByRef fldNames As Object(), ByRef fldTypes As Object(), ByRef oTab As XlTable, ByVal db As CLDBCommon.IDBAccessor)
        Dim bCheckOK As Boolean
        Dim rng As CellRange = oTab.Rng.Clone()

        Dim i, j As Integer
        Dim dim2 As Integer = UBound(fldNames, 1)    '搜集集值时，由于可扩展，所以不是精确的
        Dim iCnt As Integer = oTab.FieldNum

        '以下遍历集值时，索引与rng横向扩展有关
        Dim iOneLineCnt As Integer = CInt(IIf(oTab.Style = CESEnum_TabStyle.ESREPEATTABLEATROW, rng.r2 - rng.r1 + 1, rng.c2 - rng.c1 + 1))

        Dim val As Object
        Dim k As Integer = 1
        Dim dataType As CESEnum_BaseType

        Dim params1 As CLDBCommon.cESParams
        params1 = New CLDBCommon.cESParams()

        ' j runs over the rows of a row-repeat table, or over the columns of any other style, as
        ' counted in iOneLineCnt.
        For j = 1 To iOneLineCnt
            i = 0     '列值/行值索引
            Dim k0 As Integer = 0
            params1.SetText(0, "kk", _caseKey)
            params1.SetInt(1, "rn", j)

            Dim jx As Integer
            For jx = 1 To iCnt
                Dim oFld As XlField = oTab(jx)
                If oFld Is Nothing Then
                    Err.Raise(-1, , ResourceText.GetText("R28600"))
                End If

                If oFld.Status Then
                    i = i + 1
                    bCheckOK = True
                    dataType = oFld.BaseType
                    If oTab.Style = CESEnum_TabStyle.ESREPEATTABLEATROW Then
                        ' Each value slot holds a two-dimensional block. A row-repeat table reads
                        ' position j down its first column, and other styles read along its first
                        ' row.
                        val = fldNames(i)(j, 1)
                    Else
                        val = fldNames(i)(1, j)
                    End If

                    NormalizeCellValue(val, dataType, bCheckOK)
                    ' k0 + 2 puts each value after kk (index 0) and rn (index 1). k0 restarts at 0
                    ' for every row.
                    DBHelper.SetColObject(params1, oFld.LocalName, val, ToDataType(dataType), False, Nothing, False, k0 + 2)
                    k0 = k0 + 1
                    k = k + 1
                End If
            Next

            ' k counts values across rows and is checked only after a whole row. For example, with
            ' 3 fields k reaches 20002 after row 6667, so that chunk is inserted, committed and
            ' started fresh.
            If k > 20000 Then
                db.InsertTable(tplName, params1)
                db.CommitTrans()
                params1 = New CLDBCommon.cESParams()
                k = 1
            End If
        Next

        ' Whatever is left after the last full chunk is flushed here. When nothing is left, k
        ' stays 1 and no insert is made.
        If k > 1 Then
            db.InsertTable(tplName, params1)
            db.CommitTrans()
        End If
    End Sub

#End Region

#Disable Warning BC42105 ' Function doesn't return a value on all code paths

End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
