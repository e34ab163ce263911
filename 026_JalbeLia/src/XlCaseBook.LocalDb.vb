' Copies the workbook's table and field definitions into XlTable/XlField objects, then writes the
' grid values of those tables into the local database and, through a separate path, into a session
' temp table on the server. InitTables_1Tab_ builds one XlTable from an ESRtTable, using
' TableRequired_, FldIsNotNull_ and Xl_getCtlType_ to work out fill rules and control types.
' Xl_2_localDb is the entry point for saving: it writes unique-row tables through Xl_2_localDb_1,
' then detail tables and finally cross tables through Xl_2_localDb_nx. Xl_2_localDb_nx collects
' cell values into arrays and hands them to a batch-insert helper. Every write is keyed by m_sKk,
' so rows from different cases stay apart in the same table.
Option Strict Off
Option Explicit On

Imports ADODB
Imports ObtaTor
Imports ESCacheNc
Imports JalbeLia.OfficeAPI.Excel
Imports EsBarcode
Imports CoDBCommonLib
Imports CLDBCommon
Partial Friend Class XlCaseBook
    Inherits XlBook


    ''' <summary>
    ''' A table counts as required only if it is marked Required and, when the authority list is not
    ''' "*", at least one of its field ids appears in that comma list. For example, fldsHasAuth
    ''' "3,7" with field ids 5 and 7 gives True; with ids 5 and 6 the function falls through and
    ''' returns the default False.
    ''' </summary>
    Private Function TableRequired_(esTab As ESRtTable) As Boolean
        Dim i As Integer
        Dim nCount As Integer
        If esTab.Required Then
            If m_oFillProp.fldsHasAuth <> "*" Then
                nCount = esTab.Fields.Count
                For i = 0 To nCount - 1
                    If ItemExists(esTab.Fields.Item(i).Id, m_oFillProp.fldsHasAuth, ",") Then
                        TableRequired_ = True
                        Exit Function
                    End If
                Next i
            Else
                TableRequired_ = True
            End If
        Else
            TableRequired_ = False

        End If
    End Function
    ''' <summary>
    ''' Fills xlTab from esTab and builds one XlField per field. For a multi-row-head table (style
    ''' 4) this is called once per headMark, and each call keeps only the fields whose HeadMark
    ''' matches, so one source table becomes several XlTables named "T&lt;id&gt;_&lt;headMark&gt;".
    ''' </summary>
    Private Sub InitTables_1Tab_(xlTab As XlTable, esTab As ESRtTable, Optional headMark As Integer = -1)
        Dim i As Integer, nCount As Integer
        Dim l As Integer, t As Integer, r As Integer, b As Integer
        Dim oXlFld As XlField


        Dim blnIsMultiRowHead As Boolean

        '群名片标记
        Dim strFldReps As String = ""

        Dim barCode As ESStd2dBarCode
        Dim codeRepo As ESStd2dBarCodeRepo
        With esTab
            xlTab.TabId = .Id
            xlTab.TabName = .Name
            xlTab.SheetId = .SheetId
            xlTab.Created = .Created
            xlTab.Required = TableRequired_(esTab)

            blnIsMultiRowHead = (.Style = 4)
            If blnIsMultiRowHead Then
                xlTab.LocalName = "T" & .Id & "_" & headMark
            End If
            ' headMark 0, or any table that is not multi-row-head, keeps the source style. Head
            ' part 1 becomes horizontal and any other head part becomes vertical.
            If Not blnIsMultiRowHead Or headMark = 0 Then
                xlTab.Style = .Style
            Else
                xlTab.Style = IIf(headMark = 1, CESEnum_TabStyle.E_TS_Horizontal, CESEnum_TabStyle.E_TS_Vertical)
            End If
            xlTab.IsCross = (.Style = CESEnum_TabStyle.E_TS_crosstab)

            xlTab.ExtRightward = .ExtRightward
            xlTab.ExtDownward = .ExtDownward


            '用于定位行列范围：
            l = 0 : t = 0 : r = 0 : b = 0

            ' While the fields are copied, the loop also tracks a bounding box: l and t take the
            ' smallest Rf and Cf, and r and b take the largest Rt and Ct. Zero means "not set
            ' yet", so the first nonzero value starts the minimum.
            nCount = .Fields.Count
            For i = 0 To nCount - 1
                With .Fields.Item(i)
                    If blnIsMultiRowHead Then
                        '在复合表头的情况下，只初始化相应headMark 的字段
                        If .HeadMark <> headMark Then
                            Continue For
                        End If
                    End If
                    oXlFld = New XlField
                    oXlFld.Parent = xlTab
                    oXlFld.fldId = .Id
                    oXlFld.FldName = .Name
                    oXlFld.LocalName = "F" & .Id
                    oXlFld.BaseType = .BaseType
                    oXlFld.headMark = .HeadMark
                    ' Required-ness is decided per field by FldIsNotNull_ using the same authority
                    ' list as TableRequired_. The not-null condition spec is copied only when the
                    ' field ends up required.
                    oXlFld.notNull = FldIsNotNull_(esTab.Fields.Item(i), m_oFillProp.fldsHasAuth)
                    If oXlFld.notNull Then
                        oXlFld.notNullCondSpec = .NotNullCond.Spec
                    End If
                    oXlFld.notNullCondDistinct = .NotNullCond.Distinct
                    oXlFld.m_oFldStdList = .FldStdList
                    oXlFld.m_oFldIdBinds = .FldIdBinds
                    oXlFld.notNullPrompt = .Prompt
                    oXlFld.fillPrompt = .FillPrompt
                    oXlFld.m_oFldLinks = .FldLinks
                    oXlFld.OpCondSpecLinkRt = .OpCondSpecLinkRt

                    oXlFld.LinkType = .LinkType
                    ' Link types 1, 2 and cellset read their settings from the first FldLinks
                    ' item, so a field of these types must carry at least one link entry.
                    If (oXlFld.LinkType > 0 And oXlFld.LinkType < 3) Or oXlFld.LinkType = CESEnum_LinkType.E_LT_cellset Then
                        With .FldLinks.Item(0)
                            oXlFld.linkRtId = .LinkRtId
                            oXlFld.linkRtName = .LinkRtName
                            oXlFld.linkUrl = .LinkToUrl
                            oXlFld.linkPara = .LinkPara
                            oXlFld.linkEditMode = .LinkEditMode
                            oXlFld.LinkIgnoreFill = .LinkIgnoreFill
                            oXlFld.LinkCheckAuth = .CheckAuth
                            oXlFld.LinkCloseOriCase = .CloseOriCase
                        End With
                    End If

                    oXlFld.StdType = .StdType
                    oXlFld.opCondSpec = .OpCondSpec
                    oXlFld.filterNoMatch = .FilterNoMatch


                    oXlFld.TreeSeparateFill = .TreeSeparateFill
                    oXlFld.StdFilter = .StdFilter
                    oXlFld.StdFilterSpec = .StdFilterSpec
                    oXlFld.StdMia = .StdMia
                    oXlFld.ListFill = .ListFill
                    oXlFld.multiSel = .MultiSel
                    oXlFld.listGrpSpec = .ListGrpSpec

                    oXlFld.stdName = .StdName
                    oXlFld.CheckDescendant = .CheckDescendant
                    ' Tree return type and node sort come from the first standard list entry. They
                    ' stay at their defaults when the field has no standard list.
                    With .FldStdList
                        If .Count > 0 Then
                            oXlFld.treeRtnType = .Item(0).TreeRtnType

                            oXlFld.SortByNode = .Item(0).SortByNode
                        End If
                    End With
                    oXlFld.isUrl = .IsUrl
                    oXlFld.is2dBarcode = .Is2dBarcode
                    oXlFld.isSignature = .IsSignature

                    ' The barcode repository is created and connected once per call, on the first
                    ' 2D-barcode field, and then reused for the rest of the fields of this table.
                    If .Is2dBarcode Then
                        If codeRepo Is Nothing Then
                            codeRepo = New ESStd2dBarCodeRepo
                            codeRepo.Connect(g_newConnState, "", "")
                        End If
                        barCode = codeRepo.GetOne(.StdId)
                        oXlFld.fld2dBarcodeType = barCode.CodeType

                    End If

                    oXlFld.NoClear = .NoClear

                    oXlFld.isMerge = .IsMerge
                    oXlFld.MergeDependFld = .MergeDependFld

                    oXlFld.FldSpecial = .FldSpecial

                    ' One NoClear field anywhere marks the whole book as having such fields. The
                    ' flag is only ever set to True here, never reset.
                    If .NoClear Then
                        Me.m_bHasNoClearFld = True
                    End If

                    oXlFld.InputFingerPrint = .InputFingerPrint
                    oXlFld.RtnTypeOnFpMatched = .RtnTypeOnFpMatched
                    oXlFld.RtnOnFpMatched = .RtnOnFpMatched
                    oXlFld.RtnOnFpMatchFail = .RtnOnFpMatchFail
                    oXlFld.ScopeOfFpMatch = .ScopeOfFpMatch
                    oXlFld.RtfIdForFpMatch = .RtfIdForFpMatch
                    oXlFld.FldMeanForFpMatch = .FldMeanForFpMatch

                    oXlFld.FileSizeLimit = .FileSizeLimit
                    oXlFld.FileExt = .FileExt
                    oXlFld.TimeFmt = .TimeFmt

                    oXlFld.AutoCompress = .AutoCompress


                    ' In read-only books Xl_getCtlType_ returns -1 for every field, so no control
                    ' type is assigned.
                    oXlFld.CtlType = Xl_getCtlType_(.StdType, .BaseType, m_bReadOnly)
                    oXlFld.stdObject = Nothing
                    oXlFld.l = .L
                    oXlFld.sheetId = .SheetId
                    oXlFld.locType = .LocType
                    oXlFld.IsMulti = (.SpecialBaseType = CESEnum_SpecialBaseType.E_SBLOB)
                    oXlFld.IgnoreChar = .IgnoreChar
                    oXlFld.DateAutoPopup = .DateAutoPopup

                    oXlFld.PropBinds = .PropBinds

                    oXlFld.InitRng(.Rf, .Cf, .Rt, .Ct)
                    If l = 0 Then
                        l = .Rf
                    Else
                        If .Rf < l Then
                            l = .Rf
                        End If
                    End If
                    If t = 0 Then
                        t = .Cf
                    Else
                        If .Cf < t Then
                            t = .Cf
                        End If
                    End If
                    If .Rt > r Then
                        r = .Rt
                    End If
                    If .Ct > b Then
                        b = .Ct
                    End If
                End With

                ' FldsList ends up as the comma-separated "F<id>" local names of the fields kept,
                ' in field order.
                xlTab.AddFld(oXlFld)
                AppItemToList(oXlFld.LocalName, strFldReps, ",", False)

            Next i
            xlTab.FldsList = strFldReps
            xlTab.InitRng(l, t, r, b)
        End With
    End Sub

    ''' <summary>
    ''' 判断字段对于录入是否必填：
    ''' 对于权限集的数据录入，如果没有对字段进行录入授权，则不必填
    ''' 对于非数据录入的case（对于rule，tempcase等），总是必填
    ''' </summary>
    Private Function FldIsNotNull_(ByRef f As ESRtField, fldsHasAuth As String) As Boolean

        Dim rtn As Boolean = (f.NotNull And (Not f.IsIdentity))

        '取消不赋值自动生成的字段的必填性
        '数据仓库设计中：可强制将某字段不赋值：
        '   1.不参与上传（即使参加了上传方案）
        '   2.仓库中不赋值
        If rtn Then
            ' Fields listed in fldIdsHasAutoIdBeforeSave get their ids before saving, so they are
            ' never checked for a value here.
            If ItemExists(f.Id, m_oFillProp.fldIdsHasAutoIdBeforeSave, ",") Then
                rtn = False
            End If
        End If

        If rtn Then
            If fldsHasAuth <> "*" Then
                '只有在权限集的情况下会考虑去掉：
                '   1.对于无录入字段的table，不需要测试必填
                '   2.对于一些字段，无录入权限，不需要测试必填
                If Not ItemExists(f.Id, fldsHasAuth, ",") Then
                    rtn = False
                End If
            End If
        End If
        '主键一定要有值！否则后续同步逻辑可能一塌糊涂！！！
        If (f.IsPk And Not f.IsIdentity) Then
            rtn = True
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first match wins. Accord/updateTs and tree standard
    ''' types return the std type itself as the control type, before the base type is looked at. A
    ''' bool field with a Tree standard therefore gets the tree control, not a checkbox.
    ''' </summary>
    Private Function Xl_getCtlType_(stdType As CESEnum_StdType, bt As CESEnum_BaseType, isReadOnly As Boolean) As CESxlEnum_ctlType
        If isReadOnly Then
            ' Read-only mode returns -1, meaning no control for any field.
            Return -1
        End If
        If stdType = CESEnum_StdType.E_STD_member_AccordBm Or stdType = CESEnum_StdType.E_STD_filter_AccordBm _
            Or stdType = CESEnum_StdType.E_STD_updateTs Then
            Return stdType
        End If
        If stdType = CESEnum_StdType.E_STD_Tree Or stdType = CESEnum_StdType.E_STD_TreeView Then
            Return stdType
        End If
        If bt = CESEnum_BaseType.E_BT_bool Then
            Return CESxlEnum_ctlType.E_CTL_Cb
        End If
        If bt = CESEnum_BaseType.E_BT_date Then
            Return CESxlEnum_ctlType.E_CTL_DatePopup
        End If
        ' A digist base type gets the clock control unless its standard is a date. A digist field
        ' with a date standard goes on to the later checks and, unless it matches one of them,
        ' ends up with the default control.
        If bt = CESEnum_BaseType.E_BT_digist And stdType <> CESEnum_StdType.E_STD_date Then
            Return CESxlEnum_ctlType.E_CTL_Clock
        End If
        If stdType = CESEnum_StdType.E_STD_member Then
            Return stdType
        End If
        If stdType = CESEnum_StdType.E_STD_Signature Then
            Return CESxlEnum_ctlType.E_CTL_SignPicture
        End If
        If stdType = CESEnum_StdType.E_STD_TreeView2 Then
            Return CESxlEnum_ctlType.E_CTL_Tv
        End If
        Return CESxlEnum_ctlType.E_CTL_Default
    End Function

    ''' <summary>
    ''' 将本地表中已存在的数据保存到本地sqlite中
    ''' </summary>
    ''' <param name="onlySimple">是否仅保存唯一行表的数据，默认值为FALSE</param>
    Friend Function Xl_2_localDb(Optional onlySimple As Boolean = False, Optional inBatchImport As Boolean = False) As Boolean
        Dim nTabCount As Integer

        Dim i As Integer
        Dim bInTrans As Boolean
        Dim XlTab As XlTable
        On Error GoTo L1
        nTabCount = m_oXlTabs.Count

        If nTabCount = 0 Then Exit Function

        ' Fill-prompt cell styles are cleared before the write and restored at L0, which every
        ' exit after this point passes through.
        m_oOperator.ClearStyleOfFillPromptCell_All()

        bInTrans = m_oDbaLocal.inTrans

        If Not bInTrans Then m_oDbaLocal.BeginTrans()

        ' First pass: cross tables are skipped. Unique-row tables are always written. Other tables
        ' are written only when onlySimple is False and their row count passes
        ' CheckDetailTableDataNum; a table that fails that check is skipped silently, not treated
        ' as a failure.
        For i = 1 To nTabCount
            XlTab = m_oXlTabs.Item(i)
            '只有xlTab.Status=TRUE时才存数据（例如，zd_report那个栅格还没经过BaseInfo表展开赋值，就不存了）
            If XlTab.Status Then

                '交叉表在后面单独写入
                If XlTab.Style = CESEnum_TabStyle.E_TS_crosstab Then
                    Continue For
                End If

                If XlTab.Style = CESEnum_TabStyle.E_TS_UniqueRow Then
                    If Not Xl_2_localDb_1(XlTab, "", inBatchImport) Then
                        GoTo L2
                    End If

                ElseIf Not onlySimple Then

                    If Not CheckDetailTableDataNum(XlTab) Then Continue For
                    If Not Xl_2_localDb_nx(XlTab, "", False, inBatchImport:=inBatchImport) Then GoTo L2

                End If
            End If
        Next i

        '交叉表数据量未超限时才写入交叉表数据
        If CheckCrossTableDataNum() Then
            For i = 1 To nTabCount
                XlTab = m_oXlTabs.Item(i)
                '只有xlTab.Status=TRUE时才存数据
                If XlTab.Status Then
                    If Not onlySimple Then
                        If XlTab.Style = CESEnum_TabStyle.E_TS_crosstab Then

                            If Not Xl_2_localDb_nx(XlTab) Then GoTo L2
                        End If
                    End If
                End If
            Next i
        End If

        If Not bInTrans Then
            If m_oDbaLocal.inTrans Then
                m_oDbaLocal.CommitTrans()
            End If
        End If

        Xl_2_localDb = True
L0:
        m_oOperator.SetStyleOfFillPromptCell_All()
        Exit Function
' L2 handles a helper that returned False. It rolls back only a transaction started here and
' returns False without recording a new error, because the helper has already set m_err.
L2:
        If Not bInTrans Then
            If m_oDbaLocal.inTrans Then
                m_oDbaLocal.RollbackTrans()
            End If
        End If
        GoTo L0
' L1 handles runtime errors. It records the error under the name "xl_2_localDb", rolls back a
' transaction this call owns, and resumes at L0 so the styles are still restored.
L1:
        Xl_2_localDb = False
        Call AssignErr(m_err, CInt(CStr(Err.Number)), Err.Description, "xl_2_localDb")
        If Not bInTrans Then
            If m_oDbaLocal.inTrans Then
                m_oDbaLocal.RollbackTrans()
            End If
        End If
        Resume L0
    End Function


    ''' <summary>
    ''' 将表t在计算机的区间内相应的（instant）数据写入本地sqlite库
    ''' </summary>
    ''' <param name="fldIds">要写入的字段ID列表（逗号分隔），为空时写入全部字段</param>
    Friend Function Xl_2_localDb_nx(Optional ByRef t As XlTable = Nothing, Optional fldIds As String = "", Optional hasMatchRng As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing, Optional ruleExecCon As Boolean = False, Optional inBatchImport As Boolean = False) As Boolean
        Try
            Dim i As Integer, nCount As Integer, hStart As Integer
            Dim oXlFld As XlField
            Dim esTabName As String

            Dim strSql As String
            Dim pIns As CLDBCommon.cESParams


            esTabName = t.LocalName

            '先清空数据：
            pIns = New CLDBCommon.cESParams
            ' pIns holds only the kk parameter. It is reused below for the max(rn) query.
            pIns.SetText(0, "kk", m_sKk, False, False, Nothing)
            m_oDbaLocal.DeleteTable(esTabName, pIns, Nothing, Nothing, Nothing)

            Dim pRs As CLDBCommon.IESRecordset

            Dim vVar() As Object '每个单元格的值，以xlfld定义的类型为defaultValue
            Dim vVarFormula As Object()

            Dim bClear As Boolean
            Dim arrFldIds() As String
            Dim nFieldNum As Integer
            Dim bTextFormula As Boolean

            ' An empty fldIds means all fields. Otherwise fldIds is a comma list of field keys, so
            ' "5,9" gives nFieldNum 2.
            If Len(fldIds) = 0 Then
                '清空后重新插入所有字段行域的内容：
                bClear = True
                nFieldNum = t.FieldCount
            Else
                bClear = False
                arrFldIds = Split(fldIds, ",")
                nFieldNum = UBound(arrFldIds) + 1
            End If

            If nFieldNum > 0 Then

                ' The arrays are 1-based with slot 0 unused. nCount fills them densely with only
                ' the fields whose Status is True, so their order matches the column list that
                ' Xl_getArrVForBatchIns1_ builds with the same filter.
                ReDim vVar(nFieldNum)
                ReDim vVarFormula(nFieldNum)

                hStart = IIf(t.Style <> CESEnum_TabStyle.E_TS_crosstab, 2, 3)
                If bClear Then
                    ' In the all-fields case the loop bound switches from FieldCount to FieldNum.
                    ' The array size above still comes from FieldCount.
                    nFieldNum = t.FieldNum
                End If
                nCount = 0
                For i = 1 To nFieldNum
                    If bClear Then
                        oXlFld = t.Item(i)
                    Else
                        oXlFld = t.Item(arrFldIds(i - 1))
                    End If
                    ' A missing field raises the R28600 resource error, which the Catch records.
                    If oXlFld Is Nothing Then
                        '不可能出现的情况！否则，表示体系有问题――应当是自动将数据库同步成xlt相同的结构！
                        Err.Raise(Number:=-1, Description:=LoadResString("R28600"))
                    End If
                    ' Fields with Status False are left out of the arrays and the insert, so they
                    ' are not saved.
                    If Not oXlFld.Status Then
                        GoTo nextI
                    End If
                    nCount = nCount + 1
                    bTextFormula = (oXlFld.BaseType = CESEnum_BaseType.E_BT_text)

                    Call Xl_getFldValue2Arr_(
                                    oXlFld,
                                    vVar,
                                    vVarFormula,
                                    nCount,
                                    hasMatchRng,
                                    rngLimit,
                                    t.Style,
                                    bTextFormula,
                                    inBatchImport)

nextI:
                Next i


                If t.Style <> CESEnum_TabStyle.E_TS_crosstab Then
                    '批量插入当前TAB所在工作表内，所有单元格的内容（整行）：
                    Call Xl_getArrVForBatchIns1_(vVar, vVarFormula, t, fldIds, hasMatchRng, rngLimit, ruleExecCon)
                Else
                    ' For a cross table only the first field's value matrix and the first field
                    ' are passed on. The cells are written one by one with a row and column
                    ' number.
                    Call Xl_getArrVForBatchIns_x_(esTabName, vVar(1), t(1), m_oDbaLocal, ruleExecCon)

                End If

                ' Reads the highest row number now stored for this case. When no rows were
                ' inserted, ifnull makes it 0.
                strSql = "select ifnull(max(rn),0) as maxRn from " & esTabName & " where kk=?"
                pRs = m_oDbaLocal.ExecQuery(strSql, pIns, Nothing)
                Using pRs
                    t.MaxRn = pRs.fields(0, 0)
                End Using

                ComputeFileBase64(t, fldIds)
            End If

            Xl_2_localDb_nx = True

        Catch ex As Exception
            Call m_err.SetError(ex, -1)
        End Try
    End Function


    ''' <summary>
    ''' 获取当前栅格内容对应的VARIANT数组，用于批量插入到sqlite库
    ''' </summary>
    Private Sub Xl_getArrVForBatchIns1_(ByRef vFld() As Object, ByRef vFldFormula() As Object, t As XlTable, Optional fldIds As String = "", Optional hasMatchRng As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing, Optional ruleExecCon As Boolean = False)
        '改成将长方形当前表的全rn，cn写入当前表

        Dim arrFldIds() As String
        Dim bAll As Boolean
        Dim nReturnRow As Integer, nReturnCol As Integer
        Dim nFieldNumRow As Integer
        Dim dbAccessorCreator As CLDBCommon.cDBAccessorCreator
        Dim dbAccessor As CLDBCommon.IDBAccessor
        Dim i As Integer
        Dim xlFld As XlField

        Dim xlTabRng As XlRng

        xlTabRng = t.Rng.Clone()

        If hasMatchRng Then
            ' Clipping applies only when the limit is on the table's sheet. Otherwise the full
            ' table range is kept and the offset below is measured from the unclipped range.
            If (rngLimit.sheetIdx = xlTabRng.sheetIdx) Then
                If t.Style = CESEnum_TabStyle.E_TS_Horizontal Then
                    xlTabRng.r1 = Max(rngLimit.r1, xlTabRng.r1)
                    xlTabRng.r2 = Min(rngLimit.r2, xlTabRng.r2)
                ElseIf t.Style = CESEnum_TabStyle.E_TS_Vertical Then
                    xlTabRng.c1 = Max(rngLimit.c1, xlTabRng.c1)
                    xlTabRng.c2 = Min(rngLimit.c2, xlTabRng.c2)
                End If
            End If

        End If

        nReturnRow = UBound(vFld, 1)

        '按行插入数组内容 ：
        If Len(fldIds) = 0 Then
            '清空后重新插入所有字段行域的内容：
            nFieldNumRow = t.FieldNum
            bAll = True
        Else

            arrFldIds = Split(fldIds, ",")
            nFieldNumRow = UBound(arrFldIds) + 1
            bAll = False
        End If

        ' nReturnCol is the offset of the clipped start from the table's own start. For example,
        ' table rows 5..20 clipped by a limit of 8..30 give r1 = 8 and an offset of 3.
        If hasMatchRng Then
            If t.Style = CESEnum_TabStyle.E_TS_Horizontal Then
                nReturnCol = xlTabRng.r1 - t.Rng.r1
            Else
                nReturnCol = xlTabRng.c1 - t.Rng.c1
            End If

        Else
            nReturnCol = 0
        End If

        dbAccessorCreator = New CLDBCommon.cDBAccessorCreator
        ' A new local accessor is created on m_conn for this insert and is committed at the end,
        ' apart from the m_oDbaLocal transaction held by Xl_2_localDb.
        dbAccessor = dbAccessorCreator.CreateAccessor_Local(Me.m_conn, "")

        Dim sqlFlds As String = ""
        Dim sqlFldTypes As String = ""

        ' Builds the column list and the matching type list with the same Status filter used when
        ' the value arrays were filled, so names, types and array slots line up one to one.
        For i = 1 To nFieldNumRow
            If bAll Then
                xlFld = t.Item(i)
            Else
                xlFld = t.Item(arrFldIds(i - 1))
            End If

            If xlFld Is Nothing Then
                '不可能出现的情况！否则，表示体系有问题――应当是自动将数据库同步成xlt相同的结构！
                Err.Raise(Number:=-1, Description:=LoadResString("R28600"))
            End If
            If Not xlFld.Status Then
                '存在预先定义，而非按服务器配置模板定义的字段，不插入数据库：
                GoTo next_I
            End If

            Call AppItemToList(xlFld.LocalName, sqlFlds, ",", True)
            Call AppItemToList(DbType_(xlFld.BaseType), sqlFldTypes, ",", True)

next_I:
        Next i

        With dbAccessor
            .BatchInsertForExcel(t.LocalName, t.Style, sqlFlds, sqlFldTypes, m_sKk, nReturnCol, vFld, vFldFormula, ruleExecCon)
        End With

        dbAccessor.CommitTrans()

    End Sub

    ''' <summary>
    ''' Writes a cross table cell by cell from the matrix vs, using the loop indices m and n as rn
    ''' and cn. Xl_getV checks each value against the field's base type. Only values for which bvOk
    ''' comes back False are placed into the parameter set.
    ''' </summary>
    Private Sub Xl_getArrVForBatchIns_x_(tabName As String, ByRef vs As Object, ByRef f As XlField, dba As CLDBCommon.IDBAccessor, Optional ruleExecCon As Boolean = False)
        Dim m As Integer
        Dim bvOk As Boolean

        Dim vType As CLDBCommon.ESDataTypes = DbType_(f.BaseType)
        Dim n As Integer, xHigh As Integer, yHigh As Integer

        '返回表格t的矩形值方阵，逐个写入DS
        Dim nFilledCount As Integer = 1
        yHigh = UBound(vs, 1)
        xHigh = UBound(vs, 2)

        Dim v As Object
        Dim esParams As New CLDBCommon.cESParams
        For m = 1 To yHigh

            For n = 1 To xHigh

                '判断取得的值和控件需要的类型是否符合，如单元格内容是文本型，而控件是数值型
                bvOk = True
                v = vs(m, n)

                Call Xl_getV(v, f.BaseType, bvOk, False, Nothing, "")

                If Not bvOk Then
                    esParams.SetText(0, "kk", m_sKk, False, False, Nothing)
                    esParams.SetInt(1, "rn", m, False, Nothing)
                    esParams.SetInt(2, "cn", n, False, Nothing)

                    DBHelper.SetColObject(esParams, f.LocalName, v, vType, False, Nothing, False, 3)
                    nFilledCount += 1
                End If
            Next
        Next m
        ' When nothing was placed and ruleExecCon is set, a row holding only kk is added so the
        ' table still gets a row for this case.
        If nFilledCount = 1 Then
            If ruleExecCon Then
                esParams.SetText(0, "kk", m_sKk, False, False, Nothing)
                nFilledCount += 1
            End If
        End If
        Dim nFillCellCount As Integer = nFilledCount - 1
        If nFillCellCount > 0 Then
            dba.InsertTable(tabName, esParams, Nothing, Nothing, Nothing)
            dba.CommitTrans()
        End If
    End Sub

    ''' <summary>
    ''' 将当前栅格内容批量插入到服务器库中本会话的临时表；失败时改为逐行插入
    ''' </summary>
    Private Sub Xl_getArrVForBatchIns1_2DB(ByRef vFld() As Object, ByRef vFldFormula() As Object, t As XlTable)
        Dim nReturnRow As Integer, nFieldNum As Integer
        Dim dbAccessor As CLDBCommon.IDBAccessor
        Dim dbAccessorCreator As CLDBCommon.cDBAccessorCreator
        Dim xlFld As XlField
        Dim xlTabRng As XlRng
        Dim tmpTabName As String, sqlFlds As String, sqlFldTypes As String
        Dim sesPrefix As String = "S" & g_newConnState.loginInfo.sesId
        Dim i As Integer

        tmpTabName = sesPrefix & "_" & t.LocalName
        xlTabRng = t.Rng.Clone()

        nReturnRow = UBound(vFld, 1)
        nFieldNum = t.FieldNum
        sqlFlds = ""
        sqlFldTypes = ""

        For i = 1 To nFieldNum
            xlFld = t.Item(i)
            If xlFld Is Nothing Then
                Err.Raise(Number:=-1, Description:=LoadResString("R28600"))
            End If
            If xlFld.Status Then
                Call AppItemToList(xlFld.LocalName, sqlFlds, ",", True)
                Call AppItemToList(DbType_(xlFld.BaseType), sqlFldTypes, ",", True)
            End If
        Next i

        dbAccessorCreator = New CLDBCommon.cDBAccessorCreator
        With g_newConnState
            dbAccessor = dbAccessorCreator.CreateAccessor(.server, .port, .db, .token, .dbmsType, .isLocal <> 0, False, .loginInfo.sesId, "")
        End With

        ' If the batch insert throws for any reason, the exception is swallowed and the same data
        ' is written row by row through a separate accessor from DBHelper.CreateDba.
        Dim dba As CLDBCommon.IDBAccessor
        Try
            dbAccessor.BatchInsertForExcel(tmpTabName, t.Style, sqlFlds, sqlFldTypes, m_sKk, 0, vFld, vFldFormula, False)
            dbAccessor.CommitTrans()
        Catch ex As Exception
            dba = DBHelper.CreateDba(g_newConnState, "")
            Xl_getArrVForBatchIns_(tmpTabName, vFld, vFldFormula, t, dba)
        End Try
    End Sub

    ''' <summary>
    ''' 按行将栅格内容逐行写入指定表，每累计20000个单元格提交一次
    ''' </summary>
    Private Sub Xl_getArrVForBatchIns_(tabName As String, ByRef vFld() As Object, ByRef vFldFormula() As Object, ByRef t As XlTable, dba As CLDBCommon.IDBAccessor)
        Dim bvOk As Boolean, bFlag As Boolean
        Dim nRow As Integer
        Dim bt As CESEnum_BaseType
        Dim nColIdx As Integer, nFldIdx As Integer, nRowCount As Integer, j As Integer, nFieldNum As Integer
        Dim esParams As CLDBCommon.cESParams
        Dim xlFld As XlField
        Dim xlTabRng As XlRng = t.Rng.Clone()

        nFldIdx = UBound(vFld, 1)
        nFieldNum = t.FieldNum
        ' Row count is the table's row span for horizontal tables and its column span otherwise.
        ' For example, r1 = 5 and r2 = 20 give 16 rows.
        nRowCount = IIf(t.Style = CESEnum_TabStyle.E_TS_Horizontal, xlTabRng.r2 - xlTabRng.r1 + 1, xlTabRng.c2 - xlTabRng.c1 + 1)

        Dim v As Object
        Dim nCellCount As Integer = 1
        esParams = New CLDBCommon.cESParams

        For nRow = 1 To nRowCount
            nFldIdx = 0
            nColIdx = 0
            ' Slots 0 and 1 hold kk and rn, so field values start at slot 2 and follow the order
            ' of the fields with Status True.
            esParams.SetText(0, "kk", m_sKk, False, False, Nothing)
            esParams.SetInt(1, "rn", nRow, False, Nothing)

            For j = 1 To nFieldNum
                xlFld = t.Item(j)
                If xlFld Is Nothing Then
                    Err.Raise(Number:=-1, Description:=LoadResString("R28600"))
                End If
                If xlFld.Status Then
                    nFldIdx = nFldIdx + 1
                    bvOk = True
                    bt = xlFld.BaseType
                    If t.Style = CESEnum_TabStyle.E_TS_Horizontal Then
                        v = vFld(nFldIdx)(nRow, 1)
                    Else
                        v = vFld(nFldIdx)(1, nRow)
                    End If
                    Call Xl_getV(v, bt, bvOk, bFlag, Nothing, "")
                    DBHelper.SetColObject(esParams, xlFld.LocalName, v, DbType_(bt), False, Nothing, False, nColIdx + 2)
                    nColIdx = nColIdx + 1
                    nCellCount = nCellCount + 1
                End If
            Next j

            ' The cell counter is checked only at the end of a row, so a batch can pass 20000 by
            ' up to one row. With 3 fields the counter reaches 20002 after row 6667, the batch is
            ' flushed and committed, and a fresh parameter set starts.
            If nCellCount > 20000 Then
                dba.InsertTable(tabName, esParams, Nothing, Nothing, Nothing)
                dba.CommitTrans()
                esParams = New CLDBCommon.cESParams
                nCellCount = 1
            End If
        Next nRow

        ' Flushes whatever is left after the last full batch. A counter still at 1 means nothing
        ' is pending.
        If nCellCount > 1 Then
            dba.InsertTable(tabName, esParams, Nothing, Nothing, Nothing)
            dba.CommitTrans()
        End If
    End Sub

End Class
