' Fills the field-standard dialog's controls from the standard record m_oRf, according to the
' standard type held in m_iStdType. ShowData is the entry point. It branches once on that type,
' sets check boxes and option buttons directly, and hands grid filling to helpers that zero a
' grid, size it to a list in m_oRf and write one row per item. The row writers turn enum values
' into display text through resource ids offset by the enum value. Option Compare Text makes every
' string comparison here case-insensitive, including the "NO_BIND", empty OpCond and id-pair
' checks.
Option Compare Text
Option Explicit On
Partial Friend Class frmDgn_FldStds
    Inherits BaseDialogForm

    Private Sub ShowData()
        If m_iStdType = CESEnum_StdType.EsTextStd OrElse m_iStdType = CESEnum_StdType.EsUseTypeStd Then
            ' Text and use-type standards both read the refresh flag from the first standard entry
            ' before the type-specific branches run.
            chkRefresh.Checked = m_oRf.FldStdList(0).StdValRefresh
        End If

        If m_iStdType = CESEnum_StdType.EsTextStd Then
            ' A text standard needs nothing beyond the refresh box.
            Exit Sub
        ElseIf m_iStdType = CESEnum_StdType.EsDropDownStd Then
            chkDropDownMia.Visible = True
            chkDropDownMia.Checked = m_oRf.StdMia
        ElseIf m_iStdType = CESEnum_StdType.EsAutoIdStd Then
            ' Runs the select button's own click handler with the button as sender, so the same
            ' code runs as when the user clicks it.
            cmdSelStd_Click(cmdSelStd, New System.EventArgs())
        ElseIf m_iStdType = CESEnum_StdType.EsIdStd Then
            Dim bHasBindFld As Boolean
            ' Whether the record has a bound field decides which auto-id options and check boxes
            ' the user may use.
            bHasBindFld = m_oRf.HasBindFld

            With m_oRf.FldStdList(0)
                ' There is no Case Else, so any other AutoIdGen value leaves all three option
                ' buttons as they were.
                Select Case (.AutoIdGen)
                    Case CesEnum_AutoIdGen.CESAIG_No

                        _optAutoIdGen_0.Checked = True

                    Case CesEnum_AutoIdGen.CESAIG_FromBind

                        _optAutoIdGen_1.Checked = True

                    Case CesEnum_AutoIdGen.CESAIG_FromNewId

                        _optAutoIdGen_2.Checked = True
                End Select

                ' With a bound field, option 2 is shown and option 0 is disabled. Without one,
                ' option 2 is hidden and option 0 stays usable.
                _optAutoIdGen_2.Visible = bHasBindFld
                _optAutoIdGen_0.Enabled = Not bHasBindFld
                chkNoBindNoId.Enabled = bHasBindFld

                ' ShowBindChg runs before the two check boxes below are loaded from the entry.
                ShowBindChg()
                chkNoBindNoId.Checked = .NoBindNoId
                chkNewIdBindChg.Checked = .NewIdBindChg
            End With
            ShowIdBinds()
        ElseIf m_iStdType = CESEnum_StdType.EsUseTypeStd Then
            Dim oUseType As Object
            ' IIf returns Object, so Checked is set late-bound. The 2D-barcode use type picks
            ' optUseType1 and every other value picks optUseType2.
            oUseType = IIf(m_oRf.FldStdList(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.CESU_2dBarcode, optUseType1, optUseType2)
            oUseType.Checked = True
            chkInputStr.Checked = m_oRf.FldStdList(0).BarcodeMia
            ShowFldBindsOf2dBarcode()
            'v4.3_身份证阅读器集成_20160921 add 
        ElseIf m_iStdType = CESEnum_StdType.EsCardRdrStd Then
            ShowFldBindsOfIdCardReader()
            'v4.3_身份证阅读器集成_20160921 add 
        ElseIf m_iStdType = CESEnum_StdType.EsActSignatureStd Then
            'v4.3 新增签名域标准
            If m_oRf.StdType = CESEnum_StdType.EsActSignatureStd Then
                ' The bind list is loaded only when the record's own type is signature. Otherwise
                ' m_sBindSignFlds keeps its current value, and that value is what builds the tree.
                m_sBindSignFlds = m_oRf.FldStdList(0).FldSign.BindRtfIds
                chkSignPad.Checked = m_oRf.FldStdList(0).FldSign.UseSignPad
                chkHW.Checked = m_oRf.FldStdList(0).FldSign.UseHW
            End If
            ShowFldBindsOfSignature(m_sBindSignFlds)
        Else
            ' All remaining types show their standard entries in grdDynamic, one row per entry.
            ShowOpCond()
            ' The row count equals the entry count because the entry moved to the end still takes
            ' a row.
            grdDynamic.RowCount = m_oRf.FldStdList.Count

            Dim I As Integer
            ' Holds the 1-based position of the first entry whose OpCond is empty. Zero means none
            ' has been found yet.
            Dim lFirstCondIndex As Integer
            Dim oStd As ESRtFldStd

            With m_oRf
                For I = 1 To .FldStdList.Count
                    oStd = .FldStdList(I - 1)
                    ' Only the first empty-condition entry is held back. Later ones go to the Else
                    ' branch and get ordinary rows. For entries A (condition), B (empty) and C
                    ' (condition), A goes to row 0, B is held, and C goes to row 3-1-1=1.
                    If oStd.OpCond = "" And lFirstCondIndex = 0 Then
                        lFirstCondIndex = I
                    Else
                        ' V4.3 树形域新需求
                        SetDynamicRow(I - 1 - IIf(lFirstCondIndex > 0, 1, 0), oStd.StdType, oStd.StdId, oStd.StdName, oStd.DtName, oStd.StdFilter, oStd.StdFilterSpec, oStd.ListGrpSpec, oStd.OpCond, oStd.TreeSeparateFill, oStd.MultiSel, oStd.ListFill, oStd.OpCond, oStd.FilterNoMatch, oStd.TreeRtnType, oStd.DistinctFromSelf, oStd.CheckDescendant, oStd.StdMia)
                    End If
                Next

                If lFirstCondIndex > 0 Then
                    ' The held entry fills the last row, row 2 in that example, so the
                    ' unconditioned standard always appears after the conditioned ones.
                    oStd = .FldStdList(lFirstCondIndex - 1)
                    ' 树形域新需求
                    SetDynamicRow(grdDynamic.RowCount - 1, oStd.StdType, oStd.StdId, oStd.StdName, oStd.DtName, oStd.StdFilter, oStd.StdFilterSpec, oStd.ListGrpSpec, oStd.OpCond, oStd.TreeSeparateFill, oStd.MultiSel, oStd.ListFill, oStd.OpCond, oStd.FilterNoMatch, oStd.TreeRtnType, oStd.DistinctFromSelf, oStd.CheckDescendant, oStd.StdMia)
                End If
            End With

            ' RowColChanged(0) is reached only when the grid has at least one row.
            If grdDynamic.RowCount = 0 Then Exit Sub
            RowColChanged(0)
        End If
    End Sub

    Private Sub ShowOpCond()
        ' Cascade standards split the space into two 190-wide columns so the condition column can
        ' show. Other types hide it and widen column 3 to 370.
        If m_iStdType = CESEnum_StdType.EsSelValWithCascade Then
            'v4.1
            grdDynamic.Columns(grdDynamic.ColumnIndex(3)).Width = 190
            ' "dgnOm_Field_Std:条件域名/标准明细"
            grdDynamic.Columns(grdDynamic.ColumnIndex(4)).Visible = True
            grdDynamic.Columns(grdDynamic.ColumnIndex(4)).Width = 190
            ' "dgnOm_Field_Std:条件"
        Else
            grdDynamic.Columns(grdDynamic.ColumnIndex(3)).Width = 370
            ' "dgnOm_Field_Std:标准名字/标准描述/标准关联数据表名"
            grdDynamic.Columns(grdDynamic.ColumnIndex(4)).Visible = False
            ' "dgnOm_Field_Std:条件"
        End If
    End Sub

    Private Sub ShowIdBinds()
        ' The count is zeroed before it is set, so the rows written below start from a freshly
        ' sized grid rather than one resized from its earlier row count.
        grdAutoId.RowCount = 0
        grdAutoId.RowCount = m_oRf.FldIdBinds.Count
        With m_oRf
            Dim I As Integer
            Dim oBind As ESRtFldStd_BindTo

            For I = 0 To .FldIdBinds.Count - 1
                oBind = .FldIdBinds(I)
                SetAutoIdRow(I, oBind.Type, oBind.Content, oBind.BindRtfId, oBind.BindRtfName, oBind.PartId)
            Next
        End With
    End Sub

    Private Sub ShowFldBindsOf2dBarcode()
        grd2dBarcodeBind.RowCount = 0
        grd2dBarcodeBind.RowCount = m_oRf.FldIdBinds.Count
        With m_oRf
            Dim I As Integer
            Dim oBind As ESRtFldStd_BindTo

            ' Each bind passes BindRtfId twice, in the second and fourth positions of SetRow.
            For I = 0 To .FldIdBinds.Count - 1
                oBind = .FldIdBinds(I)
                'v4.2 与二维码标准关联的二维码内容域名
                grd2dBarcodeBind.SetRow(I, oBind.Content, oBind.BindRtfId, oBind.PartId, oBind.BindRtfId)
            Next
        End With
    End Sub

    'v4.3_身份证阅读器集成_20160921 add
    Private Sub ShowFldBindsOfIdCardReader()
        grdInfoCollection.RowCount = 0
        grdInfoCollection.RowCount = m_oRf.FldIdBinds.Count

        With m_oRf
            Dim I As Integer
            Dim oBind As ESRtFldStd_BindTo
            Dim strRecStartIdx As String = ""
            ' sExcept is only searched as text. A row gets the extra label when the text of its
            ' PartId occurs anywhere inside this resource string.
            Dim sExcept As String = LoadResString(ESMbCore12.G_RES_RC_START + 104)       '照片 

            For I = 0 To .FldIdBinds.Count - 1
                oBind = .FldIdBinds(I)
                If sExcept.Contains(oBind.PartId.ToString) Then
                    ' The label is loaded from one resource with a second loaded resource passed
                    ' as its extra argument. Rows that do not match get an empty label.
                    strRecStartIdx = LoadResString(G_RES_RC_START + 463, LoadResString(ESMbCore12.G_RES_RC_START + 371))
                Else
                    strRecStartIdx = ""
                End If
                ' 基本信息采集关联文档域          
                'v4.3_身份证阅读器集成_20160921 add
                grdInfoCollection.SetRow(I, oBind.Content, oBind.BindRtfId, oBind.PartId, oBind.BindRtfId, strRecStartIdx)
                'v4.3_身份证阅读器集成_20160921 add
            Next
        End With
    End Sub
    Private Sub ShowFldBindsOfSignature(ByVal checkedFlds As String)
        ' Pads the list so every entry sits between quotes. The search below then looks for whole
        ' table and field id pairs, for example table 3 and field 7 become "3","7", so an id cannot
        ' match only part of a longer id or straddle two pairs.
        Dim strCheckFlds As String = ","""",""" & checkedFlds & ""","""""
        ' Each table becomes a parent node keyed "OM_TABLE_ID" plus its id, and its fields are
        ' added beneath it.
        For Each oTab As ESRtTable In m_oTabs
            tvSign.AddNode("OM_TABLE_ID" & oTab.Id, oTab.Name)
            For Each oFld As ESRtField In oTab.Fields
                ' Fields of base type BT_RtfDomain never appear in the signature tree.
                If oFld.BaseType <> CESEnum_BaseType.BT_RtfDomain Then
                    ' With an empty bind list the search is skipped and every field is added as
                    ' "OTHER_FLD".
                    If checkedFlds <> "" Then
                        If HasSignBind(strCheckFlds, oTab.Id.ToString, oFld.Id.ToString) Then
                            ' A bound field is keyed "SIGN_FLD" and added with the final argument
                            ' True. Continue For stops it from being added a second time as
                            ' "OTHER_FLD".
                            tvSign.AddNode("SIGN_FLD" & oFld.Id, oFld.Name, "OM_TABLE_ID" & oTab.Id, , , , , True)

                            Continue For ' 已选中的文档的列表跳过
                        End If
                    End If
                    tvSign.AddNode("OTHER_FLD" & oFld.Id, oFld.Name, "OM_TABLE_ID" & oTab.Id)
                End If
            Next
        Next
    End Sub

    Private Function HasSignBind(ByVal sFlds As String, ByVal sTabId As String, ByVal sFldId As String) As Boolean
        ' The first item is the leading pad, so pairs start at index 1.
        Dim aItems() As String = Split(sFlds, """,""")
        ' Splitting the padded text of binds 3,7 and 4,9 on the quote-comma-quote separator gives
        ' six items: a leading pad, 3, 7, 4, 9 and a trailing pad. UBound is 5, so the loop visits
        ' indices 1 and 3 and never reads a pad as an id.
        For I As Integer = 1 To UBound(aItems) - 1 Step 2
            If aItems(I) = sTabId AndAlso aItems(I + 1) = sFldId Then Return True
        Next
        Return False
    End Function

    'v4.3 新增参数 checkDescendant 是否检查后代域 1 = 检查 0 = 不检查
    Private Sub SetDynamicRow(ByVal row As Integer, ByVal stdType As CESEnum_StdType,
        ByVal stdId As Integer, ByVal stdName As String,
        ByVal dtName As String, Optional ByVal stdFilter As String = "", Optional ByVal stdFilterSpec As String = "",
        Optional ByVal listGrpSpec As String = "", Optional ByVal opCond As String = "",
        Optional ByVal treeSeparateFill As Int32 = 1,
        Optional ByVal multiSelList As Boolean = True,
        Optional ByVal listFill As String = "", Optional ByVal opCondSpec As String = "",
        Optional ByVal filterNoMatch As Int32 = False,
        Optional ByVal treeRtnType As Integer = 0,
        Optional ByVal distinctFromSelf As Int32 = 1,
        Optional ByVal CheckDescendant As Integer = 0,
        Optional ByVal stdMia As Integer = 0)   ' 下拉单选项是否缺失
        '附表的选择域不能多选
        If stdType = CESEnum_StdType.EsListStd And m_oRt.Style = CESEnum_TabStyle.OTS_Append Then
            ' A list standard on an append-style table is forced to single selection, whatever
            ' value the caller passed.
            multiSelList = False
        End If
        ' filterNoMatch is an Int32 compared with False, so any nonzero value is written as 1 and
        ' zero as 0.
        grdDynamic.SetRow(row, stdName, GetStdType(stdType), stdFilter, opCond,
                stdId, CInt(stdType), dtName, stdFilterSpec, listGrpSpec, treeSeparateFill, multiSelList, listFill, opCond, "", IIf(filterNoMatch <> False, 1, 0), treeRtnType, distinctFromSelf, CheckDescendant, stdMia)
        '如果数据表名为空，则数据表名列的单元格不可用
        '在选择标准后可以自动填写。
        If dtName = "" Then
            grdDynamic.Rows(row).Cells(2).ReadOnly = True
        End If
    End Sub

    Private Function GetStdType(ByVal stdType As CESEnum_StdType) As String
        Select Case (stdType)
            Case CESEnum_StdType.EsSelValWithCascade
                ' Cascade standards use the base scene resource itself. Every other type adds its
                ' enum value to that base.
                GetStdType = LoadResString(gc_iStartStdScene)
            Case Else
                GetStdType = LoadResString(gc_iStartStdScene + stdType)
        End Select
    End Function

    Private Sub SetAutoIdRow(ByVal row As Integer, ByVal partType As CESEnum_IdPartType, ByVal content As Object, ByVal bindRtfId As String, ByVal bindRtfName As String, ByVal partId As Integer)

        ' "NO_BIND" marks a part with no bound field and is shown as an empty id.
        If bindRtfId = "NO_BIND" Then
            bindRtfId = ""
        End If

        grdAutoId.SetRow(row, GetPartType(partType), GetContent(partType, content), bindRtfName, partType, partId, bindRtfId)

        If partType <> CESEnum_IdPartType.EsIdPartRtfFld Then
            ' Only parts bound to a document field keep column 3 editable.
            grdAutoId.CellReadonly(row, 3) = True
        End If

    End Sub

    Private Function GetContent(ByVal partType As CESEnum_IdPartType, ByVal content As Object) As String

        Select Case (partType)

            Case CESEnum_IdPartType.EsIdPartSysVar
                GetContent = GetSysVar(content)

            Case CESEnum_IdPartType.EsIdPartDateVar
                GetContent = GetDateVar(content)

            Case Else
                ' Parts other than system and date variables show their stored content converted
                ' to text.
                GetContent = content
        End Select

    End Function

    Private Function GetSysVar(ByVal sysVar As CESEnum_IdSysVar) As String

        ' Values up to 2 add directly to gc_iStartSysVar, and larger values are shifted down by 5.
        ' For example, 8 loads gc_iStartSysVar+3 and 2 loads gc_iStartSysVar+2.
        GetSysVar = LoadResString(gc_iStartSysVar + sysVar - IIf(sysVar <= 2, 0, 5))

    End Function

    Private Function GetDateVar(ByVal dateVar As CESEnum_YmdStyle) As String

        ' The date style enum value is added to gc_iStartDateVar. For example, style 3 loads the
        ' resource at gc_iStartDateVar+3.
        GetDateVar = LoadResString(gc_iStartDateVar + dateVar, "{}")

    End Function

    Private Function GetPartType(ByVal partType As CESEnum_IdPartType) As String

        ' Each known part type loads the resource at gc_iStartIdPartType plus its enum value, with
        ' a fixed label as the second argument. Any other type yields an empty string.
        Select Case (partType)

            Case CESEnum_IdPartType.EsIdPartText
                GetPartType = LoadResString(gc_iStartIdPartType + partType, "输入")

            Case CESEnum_IdPartType.EsIdPartSysVar
                GetPartType = LoadResString(gc_iStartIdPartType + partType, "系统变量")

            Case CESEnum_IdPartType.EsIdPartDateVar
                GetPartType = LoadResString(gc_iStartIdPartType + partType, "日期变量")

            Case CESEnum_IdPartType.EsIdPartAutoInc
                GetPartType = LoadResString(gc_iStartIdPartType + partType, "自动增量")

            Case CESEnum_IdPartType.EsIdPartRtfFld
                GetPartType = LoadResString(gc_iStartIdPartType + partType, "关联文档域")
            Case Else
                GetPartType = ""
        End Select

    End Function


End Class
