' Writes incoming values into the per-sheet cell arrays and grows input tables by inserting rows
' or columns. Cell values pass through ProcOneCell_SetV_, which flags changes, checks dropdown
' values against case_dd_v, queues dependent formulas and converts time and date text. Table
' growth starts in Rule_insBatch or InsRCOnOpenCase_ and goes into expandForm. expandForm lifts
' merges, has cRuleAgent rebuild the template XML, reloads it, and then repeats the insertion in
' moArrV through expandArrV0_R or expandArrV0_C before merging again and recalculating. moTpRoot,
' moTsNode, moArrV and moSheetInfo are shared and must stay in step: the template is reloaded
' before the value arrays grow, because the new sheet row count is read after loadRoot.
Imports System.Collections
Imports System.Xml
Imports System.Web.HttpContext

Imports CLDBCommon
Imports ESWeb10.ESWeb10
Imports ESCal3
Imports ESDm
Imports ESCalCln10
Imports Newtonsoft.Json.Linq

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook


#Region "procCellData,赋值"
#Region "================== 赋回填数据值/操作单元格属性值 =================="
    ''' <summary>
    ''' Sets the value of one cell hashtable and reports through valChged whether it differs from
    ''' what the cell held. v is passed by reference and comes back as the stored, converted text.
    ''' sh is 0-based, and mia and sn only matter when createDropdown is set.
    ''' </summary>
    Private Sub ProcOneCell_SetV_(ByRef oCell As Hashtable, ByRef v As String, ByVal f As xlField, _
        ByVal CallOnOpenCase As Boolean, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByRef valChged As Boolean,
            Optional ByVal createDropdown As Boolean = False, Optional ByVal mia As Integer = 0, Optional ByVal sn As String = "")
        ' Cells carrying mr or mc are covered parts of a merge, given as an offset from their base
        ' cell, so nothing is written to them here.
        If oCell.ContainsKey("mr") = True Then Return  '说明是合并格，无值，无需处理
        If oCell.ContainsKey("mc") Then Return


        ' A Nothing value is treated as empty text, so the comparisons below always work on
        ' strings.
        If v Is Nothing Then v = ""

        valChged = False

        ' When called on open and thisBookIsNewOrTransWi_ is true, an empty incoming value does
        ' not wipe a value the cell already holds. The stored value is kept but still counted as
        ' changed, so its dependent formulas get gathered.
        If CallOnOpenCase AndAlso thisBookIsNewOrTransWi_() AndAlso v = "" AndAlso getProp(oCell, "v", "").ToString <> "" Then
            v = getProp(oCell, "v", "").ToString
            valChged = True  '附计算通过 调整
        Else
            ' The comparison uses the raw text before the type conversion below, so "5" against a
            ' stored "5.0" counts as a change.
            If v.ToString <> getProp(oCell, "v", "").ToString Then
                valChged = True
            End If
        End If

        If createDropdown Then
            ' Only for mia 0 and a non-empty value: the value is counted among the case_dd_v rows
            ' for this book key and dropdown name sn.
            If mia = 0 AndAlso Not String.IsNullOrEmpty(v) Then
                Dim prams As New cESParams
                Dim rs As CLDBCommon.IESRecordset
                Dim strSql As String
                strSql = ""
                strSql = "select count(1) "
                strSql = strSql & " from case_dd_v "
                strSql = strSql & " where kk=? and cboName=? and v=? "
                prams.SetText(0, "kk", thisBook.kk)
                prams.SetText(1, "cboName", sn)
                prams.SetText(2, "v", v)
                rs = m_oDba.ExecQuery(strSql, prams)
                Using rs
                    ' A zero count means the value is not one of the saved options for this
                    ' dropdown, so it is cleared and marked changed.
                    If Not rs.eof AndAlso rs.fields(0, 0) = 0 Then  '匹配到自定义选项
                        v = ""
                        valChged = True
                    End If
                End Using
            End If

        End If

        'get need calculate cells and formula to array.
        If valChged Then
            ' During open, dependent cells are gathered only when calAllFormulas_ is true. The
            ' calculator takes a 1-based sheet index, hence sh+1, and adds the cells to
            ' mhFormulaCells.
            If CallOnOpenCase AndAlso Not calAllFormulas_() Then
            Else
                moCalculator.getNeedCalCellsByParam(sh + 1, r, c, mhFormulaCells)
            End If
        End If


        '公式或各字段类型取得的v转换，Web显示v为字符串显示值格式，内部取得为数值英值
        Dim h As String = v
        ' Date-time and flag fields keep the text as given. Of the other types, only time and date
        ' fields are converted.
        Dim fldType As ESDataTypes = f.BaseType
        If h IsNot Nothing AndAlso h.Length > 0 Then
            Select Case fldType
                Case ESDataTypes.ES_DATETIME, ESDataTypes.ES_FLAG
                Case Else
                    If fldType = ESDataTypes.ES_TIME Then
                        ' For time fields the substring "00:00:00" is removed first, then a purely
                        ' numeric time becomes date text through numToDate.
                        If h.IndexOf("00:00:00") <> -1 Then
                            h = h.Replace("00:00:00", "")
                        End If
                    End If
                    If fldType = ESDataTypes.ES_TIME AndAlso IsNumeric(h) Then
                        h = numToDate(h)
                    ElseIf fldType = ESDataTypes.ES_DATE AndAlso IsNumeric(h) Then
                        ' A numeric date value is passed through Format with an empty format
                        ' string.
                        h = Format(CDbl(h), "")
                    End If
            End Select
        End If

        ' The converted text goes both to the cell and back into the caller's v, so callers see
        ' exactly what was stored.
        oCell.Item("v") = h
        v = h
    End Sub
#End Region

    ''' <summary>
    ''' Copies data-validation settings from XML onto each cell of the ranges it names. Any child
    ''' element lacking either an rng or a dv child is skipped.
    ''' </summary>
    Private Sub ProcCellDataValidation(ByVal sNode As XmlElement)
        If sNode Is Nothing Then Return
        Dim sh As Integer, coC1 As Integer, coC2 As Integer
        Dim oCell As Hashtable
        Dim r As Integer, c As Integer
        Dim dv As XmlElement, rng As XmlElement, PT As XmlElement
        Dim r1 As Integer, r2 As Integer
        For Each PT In sNode.ChildNodes
            rng = PT.SelectSingleNode("rng")
            If rng Is Nothing Then Continue For
            dv = PT.SelectSingleNode("dv")
            If dv Is Nothing Then Continue For
            r1 = rng.GetAttribute("r1")
            r2 = rng.GetAttribute("r2")
            coC1 = rng.GetAttribute("c1")
            coC2 = rng.GetAttribute("c2")
            ' The sh attribute is 1-based and moArrV is indexed from 0 by sheet, while r and c
            ' index the row and column lists as given.
            sh = rng.GetAttribute("sh") - 1

            For r = r1 To r2
                For c = coC1 To coC2
                    oCell = moArrV.Item(sh)(r)(c)

                    ' Only a positive type t writes anything; cells in ranges with t 0 or below
                    ' keep their properties. The dvit and dvim values are copied only when si is
                    ' exactly the text "True".
                    If CDbl(dv.GetAttribute("t")) > 0 Then
                        appendProp(oCell, "dvt", dv.GetAttribute("t"))
                        If dv.GetAttribute("si") = "True" Then
                            appendProp(oCell, "dvsi", dv.GetAttribute("si"))
                            appendProp(oCell, "dvit", dv.GetAttribute("it"))
                            appendProp(oCell, "dvim", dv.GetAttribute("im"))
                        End If
                        appendProp(oCell, "ime", dv.GetAttribute("ime"))
                    End If

                Next
            Next
        Next
    End Sub
#End Region

#Region "Expand Table"
    ''' <summary>
    ''' Applies a batch of insertions to table t, given as comma-separated "position:count" pairs
    ''' where position is 0-based within the table. For example, "1:2,4:1" inserts 2 records and
    ''' then 1. The total is returned through insNum and added to MaxRn.
    ''' </summary>
    Friend Sub Rule_insBatch(ByRef t As xlTable, ByVal insBatch As String, ByRef insNum As Integer)
        Dim sBlock() As String, sNode As String
        sBlock = Split(insBatch, ",")

        Dim insBatchLen As Integer, i As Integer, sRNode As XmlElement, insertedNum As Long
        Dim rn0 As Long, rn1 As Long, bInserAt As Long, InserNums As Long, InserNumsAt As Long, TotalNums As Long = 0
        insertedNum = 0

        insBatchLen = UBound(sBlock)
        sRNode = moTsNode.SelectSingleNode("t[@i='" & t.tabId & "']")
        TotalNums = 0
        For i = 0 To insBatchLen
            bInserAt = Split(sBlock(i), ":")(0)   '从0开始计数
            InserNums = Split(sBlock(i), ":")(1)

            ' Turns the table-relative position into a sheet row or column: with r1 = 5 and
            ' position 2 this gives 5 + 2 - 1 = 6, which expandForm copies from. Rows are copied
            ' with their values because insertBlankRow is False.
            InserNumsAt = IIf(t.Style = CESEnum_TabStyle.ES_ROW, t.rng.r1, t.rng.c1) + bInserAt - 1 ''从1基索引开始计数，即第一行索引为1

            expandForm(IIf(t.Style = CESEnum_TabStyle.ES_ROW, "r", "c"), InserNums, InserNumsAt, sRNode, False)

            TotalNums = TotalNums + InserNums
        Next
        insNum = TotalNums

        ' When nothing was inserted there are no merges to redraw.
        If TotalNums = 0 Then Exit Sub
        t.MaxRn = t.MaxRn + TotalNums

        Dim rn0Step As Long, numStep As Long, idx As Integer, o As xlField, i0 As Long, minInsAt0 As Long
        Dim xr As xlRng

        rn0Step = Split(sBlock(0), ":")(0)   '从0开始计数
        i0 = insBatchLen
        minInsAt0 = Split(sBlock(i0), ":")(0)
        idx = 0
        numStep = 0
        rn0 = 0

        '将被覆盖单元格取消合并
        While idx <= insBatchLen
            rn0Step = Split(sBlock(idx), ":")(0)
            ' For each pair, rn0 is the larger of two counts: the records from that position to
            ' the table end, and the span from that position to the last pair's position plus all
            ' inserted records. Example: RecNum 3 and the single pair "1:2" give max(3-1+1,
            ' 1-1+1+2) = 3.
            rn0 = Math.Max(t.RecNum - rn0Step + 1, Split(sBlock(i0), ":")(0) - rn0Step + 1 + TotalNums)

            ' Each merged field of the table is unmerged over the range from GetXlRngOnFld_ and
            ' then set again with no dependency, so merges stretched by the insertion are redrawn.
            For i = 1 To t.fieldNum
                o = t.item(i)
                If o.isMerge Then
                    xr = GetXlRngOnFld_(o, t.Style, rn0, rn0Step, 0, 1)
                    xl_UnMerge(xr, t.Style)
                    xl_setMerge(xr, t.Style, False, Nothing)
                End If
            Next

            idx = idx + 1
        End While
    End Sub

    ''' <summary>
    ''' Grows a range by recordNum at its end: r2 for row tables and c2 for column tables. Any other
    ''' style leaves the range unchanged.
    ''' </summary>
    Friend Sub expandRng(ByRef rng As xlRng, ByVal style As CESEnum_TabStyle, ByVal recordNum As Long)
        With rng
            If style = CESEnum_TabStyle.ES_ROW Then
                .r2 = .r2 + recordNum
            ElseIf style = CESEnum_TabStyle.ES_COL Then
                .c2 = .c2 + recordNum
            End If
        End With

    End Sub


    ''插入行列的计算并不完善，目前只支持单行输入表
    Public Sub expandForm( _
            ByVal insertFlag As String, _
            ByVal insertRowNum As Integer, _
            ByVal CopyFromRc As Integer, _
            ByVal tNode As System.Xml.XmlElement, _
            Optional ByVal insertBlankRow As Boolean = True, Optional ByVal CallOnOpenCase As Boolean = False)
        ' Inserts insertRowNum rows (insertFlag "r") or columns ("c") copied from position
        ' CopyFromRc of the table in tNode. The steps run in order: merges are lifted, the
        ' template is rebuilt and reloaded, the value array is grown to match, merges are
        ' restored, and then the changed lines are recalculated.
        m_bExpended = True
        Dim sTpStruct As String, sTpKyVals As String
        Dim sh As Integer

        Dim root As cRuleAgent
        Dim sTb As String
        Dim bLastRow As Boolean
        Dim orgR2 As Integer
        Dim sFld As XmlElement

        sh = tNode.GetAttribute("sh") - 1

        root = New cRuleAgent
        sTb = tNode.GetAttribute("i")
        ' The template XML is handed to ExpandTableForWeb as a string, and that same string is
        ' what gets reloaded into moTpRoot afterwards.
        sTpStruct = moTpRoot.OuterXml   '用于储存表的结构，为模板原有状态，在功能中绝不能更添模板结构
        sTpKyVals = ""
        bLastRow = False

        ' Style 1 tables take their end r2 or c2 from the table node. Other styles take it from
        ' the first field whose hm attribute is 0.
        If CDbl(tNode.GetAttribute("s")) = 1 Or CDbl(tNode.GetAttribute("s")) = 1 Then   '列表或单行
            orgR2 = tNode.GetAttribute(insertFlag & "2")

        Else
            sFld = tNode.SelectSingleNode("f[@hm=0]")   '竖表取第一个字段
            orgR2 = sFld.GetAttribute(insertFlag & "2")
            sFld = Nothing
        End If
        ' CopyFromRc 0 defaults to the line before the table end. When CopyFromRc equals the end,
        ' the insertion is flagged as after the last line.
        If CopyFromRc = 0 Then
            CopyFromRc = orgR2 - 1
        End If
        If CopyFromRc = orgR2 Then bLastRow = True


        Dim CopyFromRcDest As Integer
        CopyFromRcDest = CopyFromRc
        ' The template is expanded from the line after CopyFromRc unless that would pass the table
        ' end. Example: orgR2 10 and CopyFromRc 8 give 9, while CopyFromRc 10 stays 10.
        If CopyFromRcDest < orgR2 Then
            CopyFromRcDest = CopyFromRcDest + 1
        End If

        Dim bMerged As Boolean = False
        ' Merged fields crossing the destination line are unmerged before the template changes.
        ' bMerged records whether any were, so the same names can be merged again afterwards.
        Dim sLocalName As String = m_oTabs.GetIsMergeFldsOnRC(insertFlag, CopyFromRcDest)
        If Not String.IsNullOrEmpty(sLocalName) Then
            bMerged = UnmergeOrMergeFlds(sLocalName, True)
        End If

        root.ExpandTableForWeb(sTpStruct, sTb, sTpKyVals, msPrintProp, _
                insertRowNum, insertFlag, CopyFromRcDest, _
                bLastRow, "")    '生成扩展后的模板结构
        root = Nothing

        '此处要加载root，以便尽快更新后续处理用到的数据
        moTpRoot.OwnerDocument.LoadXml(sTpStruct)
        moTpRoot = moTpRoot.OwnerDocument.DocumentElement


        '获取更新扩展后的值数组
        Dim orgRows As Integer = moSheetInfo(sh).item("rows")
        loadRoot(moTpRoot)
        Dim newRows As Integer = moSheetInfo(sh).item("rows")

        Dim oldrows As Integer = newRows - orgRows '多扩展的行数

        If insertFlag = "r" Then
            ' Rows are copied in the value array after CopyFromRc. Any surplus rows the template
            ' gained beyond insertRowNum are added as blank rows after orgRows + insertRowNum, so
            ' the array matches the new sheet size.
            expandArrV0_R(moArrV(sh), CopyFromRc, insertRowNum, insertBlankRow)

            If oldrows > insertRowNum Then
                expandArrV0_R(moArrV(sh), CLng(orgRows) + insertRowNum, oldrows - insertRowNum, True)
            End If
        Else
            expandArrV0_C(moArrV(sh), CopyFromRc, insertRowNum, insertBlankRow)
        End If

        '重新取消原合并单元格
        If bMerged Then
            ' Merging again follows each field's merge dependency. Afterwards, unless called on
            ' open, only the changed lines of sheet sh+1 are recalculated. With orgR2 10,
            ' CopyFromRc 10 and 2 inserted, that covers 3 lines starting at 10; CopyFromRc 8 would
            ' cover 2 lines from 9.
            UnmergeOrMergeFlds(sLocalName, False)
        End If

        '如果是OnOpen初始化时的扩展，计算在OnOpen后执行
        If Not CallOnOpenCase Then

            '因为计算算法所有变化的只能是表内附计算公式，采用计算开关方法只能重置所有公式，故将变化
            '的行传给计算方法，只计算变化行 
            calFormulasOnExpened(True, insertFlag, CInt(IIf(CopyFromRc < orgR2, CopyFromRc + 1, CopyFromRc)), CInt(IIf(CopyFromRc < orgR2, insertRowNum, insertRowNum + 1)), sh + 1)  '扩展表时CopyFromRc，已在expendArr_处理过         doExpend CopyFromRc _R = CopyFromRc + 1
        End If
    End Sub

    ''' <summary>
    ''' 设置或取消单元格的合并，此方法应在前台有效单元格设置时，对多个同时处理，以通用xlRng处理，直接到后台来。
    ''' </summary>
    ''' <param name="fldLocalNames"></param>
    ''' <param name="unmerge"></param>
    ''' <remarks></remarks>
    Private Function UnmergeOrMergeFlds(ByVal fldLocalNames As String, ByVal unmerge As Boolean) As Boolean
        ' Returns True only if at least one listed name is a merged field. An invisible book or an
        ' empty list returns False without touching any merge.
        Dim UnmergeOrMerge As Boolean = False
        If Not thisBook.Visible Then Return UnmergeOrMerge
        If String.IsNullOrEmpty(fldLocalNames) Then Return UnmergeOrMerge

        ' The names are comma-separated local names. Names that match no field, or that match a
        ' field which is not merged, are skipped.
        Dim strs() As String = fldLocalNames.Split(",")
        Dim fld As xlField, str As String
        For Each str In strs
            fld = Tables.GetFld(str)
            If fld IsNot Nothing AndAlso fld.isMerge Then
                If unmerge Then
                    '最新取消合并的方法
                    With fld
                        ' Unmerging uses the field's own range and its parent table's style;
                        ' merging goes through the field's merge dependency instead.
                        xl_UnMerge(.rng, DirectCast(fld.Parent, xlTable).Style)
                    End With
                Else
                    xl_setMergeByMergeDepend(fld)
                End If
                UnmergeOrMerge = True
            End If
        Next

        Return UnmergeOrMerge
    End Function

    ''' <summary>
    ''' 按字段的合并依赖字段设置合并区域
    ''' </summary>
    ''' <param name="fld"></param>
    ''' <remarks></remarks>
    Private Sub xl_setMergeByMergeDepend(ByRef fld As xlField)
        ' Merges a field's range, taking the dependency range from the field whose id is in its
        ' mergeDependFld attribute in moTsNode. When the field node is not found or the id is 0,
        ' the field is merged on its own range with no dependency.
        Dim bDepend As Boolean = False
        Dim dependFldId As Integer
        Dim c1 As Long, c2 As Long, r1 As Long, r2 As Long
        Dim dependNode As XmlElement, fldNode As XmlElement
        Dim dependRng As xlRng = Nothing

        fldNode = moTsNode.SelectSingleNode("t/f[@i='" & fld.fldId & "']")
        If fldNode IsNot Nothing Then
            dependFldId = fldNode.GetAttribute("mergeDependFld")
            If dependFldId <> 0 Then
                dependNode = moTsNode.SelectSingleNode("t/f[@i='" & dependFldId & "']")
                r1 = dependNode.GetAttribute("r1")
                c1 = dependNode.GetAttribute("c1")
                r2 = dependNode.GetAttribute("r2")
                c2 = dependNode.GetAttribute("c2")
                dependRng = New xlRng
                ' The dependency range uses the depend field's r1, c1, r2 and c2 but is placed on
                ' the sheet of the field being merged.
                dependRng.setRng(r1, c1, r2, c2, fld.rng.sheetIdx)
                bDepend = True
            End If
        End If

        xl_setMerge(fld.rng, DirectCast(fld.Parent, xlTable).Style, bDepend, dependRng)
    End Sub

    ''' <summary>
    ''' 数据库操作完成后调整所有二维数组中的合并属性
    ''' 插入行列后，前台计算根据二维数组信息，但此时二维数组还没更新，故会出现表2（无表1值计算）不能计算的问题
    ''' 故此过程处理此问题，首先把所有从前台传过来的更新信息写入到形态数组，但不包括总行、序号、附计算信息
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AdjustXlDtRngFromXml()
        ' Copies each f element's range and edit style from moTsNode onto the matching xlField. It
        ' then sets each table's extent from the first of its fields met in document order.
        If m_oTabs.Count = 0 Then Exit Sub
        Dim fld As xlField
        Dim Nds As XmlNodeList = moTsNode.GetElementsByTagName("f")
        Dim fldNd As XmlElement
        Dim strLocalName As String = ""
        Dim tbl As xlTable
        For Each fldNd In Nds
            fld = m_oTabs.GetFld(fldNd.GetAttribute("i"))
            fld.rng.setRng(fldNd.GetAttribute("r1"), fldNd.GetAttribute("c1"), fldNd.GetAttribute("r2"), fldNd.GetAttribute("c2"))
            fld.EditStyle = fldNd.GetAttribute("s")

            tbl = fld.Parent
            ' strLocalName lists the tables already handled, so each table's range and RecNum are
            ' set only once. Example: a first field spanning rows 4 to 9 in a row table gives
            ' RecNum 9 - 4 + 1 = 6.
            If f_itemExists(tbl.LocalName, strLocalName, ",") = False Then
                f_appItemToList(tbl.LocalName, strLocalName, ",")
                If tbl.Style = CESEnum_TabStyle.ES_ROW Then
                    tbl.rng.r1 = fld.rng.r1
                    tbl.rng.r2 = fld.rng.r2
                    tbl.RecNum = tbl.rng.r2 - tbl.rng.r1 + 1
                ElseIf tbl.Style = CESEnum_TabStyle.ES_COL Then
                    tbl.rng.c1 = fld.rng.c1
                    tbl.rng.c2 = fld.rng.c2
                    tbl.RecNum = tbl.rng.c2 - tbl.rng.c1 + 1
                End If
            End If

        Next
    End Sub


    ''' <summary>
    ''' 设置，打开时，满足书页保留原来输入行规则
    ''' 打开用户编号时,判断实际记录行数，如果比模板设定的输入行的行数多，则插入行，
    ''' 插入标准：默认为每个输入表第二行下方插入，第二行不存在就在第一行下方插入；
    ''' 若第二行样式为可计算合并行，则第一行下方插入
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InsRCOnOpenCase_()
        ' Runs at open. For each row or column table, if the database holds more records for this
        ' book key than the template has input lines, the extra lines are inserted.
        Dim tblNum As Integer = m_oTabs.Count

        Dim sql As String, rdoComp As Integer, insRC As Integer, insRcAt As Integer
        Dim prams As New cESParams
        prams.SetText(0, "kk", Me.thisBook.kk)

        Dim i As Integer, tabl As xlTable, sTNode As XmlElement
        For i = 1 To tblNum
            tabl = m_oTabs.item(i)

            If (tabl.Style = CESEnum_TabStyle.ES_ROW Or tabl.Style = CESEnum_TabStyle.ES_COL) Then
                ' The count comes from the table named by LocalName, filtered on the book key. The
                ' same parameter set is reused for every table.
                sql = "select count(*) as num from " & tabl.LocalName & " where kk=? "
                Dim rs = m_oDba.ExecQuery(sql, prams)
                Using rs
                    rdoComp = rs.fields(0)
                End Using

                ' Only a positive difference inserts; equal or fewer records leave the table
                ' unchanged.
                insRC = rdoComp - tabl.RecNum

                If insRC > 0 Then
                    insRcAt = IIf(tabl.Style = CESEnum_TabStyle.ES_ROW, tabl.rng.r2, tabl.rng.c2)
                    ' With more than two input lines, the insertion point moves one line above the
                    ' end. Example: r2 12, RecNum 3 and 5 records insert 2 lines at 11.
                    If tabl.RecNum > 1 And tabl.RecNum > 2 Then   '第二行  
                        insRcAt = insRcAt - 1
                    End If


                    sTNode = moTsNode.SelectSingleNode("t[@i='" & tabl.tabId & "']")    '取得表节点
                    ' Blank lines are inserted with the open flag set, so expandForm does not
                    ' recalculate formulas itself.
                    expandForm(IIf(tabl.Style = CESEnum_TabStyle.ES_ROW, "r", "c"), insRC, insRcAt, sTNode, True, True)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' 扩展行向二维数组
    ''' </summary>
    ''' <param name="arrTab">数据内存中对应Sheet的值数组</param>
    ''' <param name="baseRC">表内序号，相对位移，不是绝对位移</param>
    ''' <param name="insertNum">插入的行数</param>
    ''' <remarks>行扩展时，表元素的二维数组，扩展保证后续行的值</remarks>
    Private Sub expandArrV0_R(ByRef arrTab As ArrayList, ByVal baseRC As Integer, ByVal insertNum As Integer, Optional ByVal insertBlankRow As Boolean = True)
        ' Inserts insertNum copies of row baseRC right after it. The row is cloned once as a
        ' template, merge bookkeeping is applied to the template and to the rows around it, and
        ' then each copy is inserted at baseRC+1.
        Dim r As Integer
        Dim sRow As ArrayList, sNewARows As ArrayList
        r = baseRC '请注意用来存放表二维数组
        r = r + 1    '绝对值计算
        Dim sRow1 As ArrayList

        Dim arrMBase() As String = Nothing '将合并的基础格的索引id放到数组中
        Dim sC2 As String = ""
        Dim j As Integer, TmpObj As Hashtable, ct As Integer

        sRow = arrTab(baseRC)
        '取得位移为行数的二维数组，因为插入行不后续引起所有二维数组的更新，故用clone时的顺序进行当前行二维数组的处理
        sNewARows = CloneObject(sRow)
        ' Columns start at 1, so element 0 of a row is never touched. sC2 lists merged columns
        ' already handled, so a merge spanning several columns is processed once, from its first
        ' column.
        For j = 1 To sNewARows.Count - 1
            TmpObj = sNewARows(j)

            '添加基础格子到 sC2变量，合并处理已移到后续代码
            If f_itemExists(j, sC2, ",") = False Then
                If TmpObj.ContainsKey("rowSpan") OrElse TmpObj.ContainsKey("mr") Then  '单元格混合更改
                    expandArrV0_setMergeR(TmpObj, arrTab, sRow, sNewARows, sC2, baseRC, j, insertNum)  '不计算展出，全部展出，因为是计算前全部展出，如果只展出一行，则整行所有值都没写入到D数组中
                End If
            End If

            ' For blank copies, value and text are emptied and src is removed. A cell currently
            ' marked cantEdit gets its sOld style back.
            If insertBlankRow Then
                TmpObj("v") = ""    '插入行所有值均为空
                appendProp(TmpObj, "txt", "")
                removeProp(TmpObj, "src")
                '展出后，需要将原行的值清除
                If TmpObj.ContainsKey("sOld") AndAlso TmpObj.Item("s") = editStyle.cantEdit Then
                    appendProp(TmpObj, "s", TmpObj.Item("sOld"))
                End If
            End If
        Next
        If sC2.Length > 0 Then arrMBase = sC2.Split(",")


        '扩展对应的位移数组
        Dim lenBase As Integer
        If Not IsNothing(arrMBase) Then
            lenBase = arrMBase.Length
        End If
        ' Copies are inserted from the highest count down at the same index, so they end up in
        ' ascending order. The merged columns of each copy get mr raised by that copy's count:
        ' with insertNum 2 and template mr 0, row baseRC+1 gets mr 1 and row baseRC+2 gets mr 2.
        For ct = insertNum To 1 Step -1
            sRow1 = CloneObject(sNewARows)
            If lenBase > 0 Then
                For j = 0 To lenBase - 1
                    TmpObj = sRow1.Item(arrMBase(j))
                    TmpObj.Item("mr") = TmpObj.Item("mr") + ct
                Next
            End If
            arrTab.Insert(r, sRow1)
        Next
    End Sub
    ''' <summary>
    ''' For every row of the sheet array, the cell at baseRC is cloned and adjusted by
    ''' expandArrV0_setMergeC when it takes part in a merge. It is then optionally blanked and
    ''' inserted insertNum times at baseRC+1.
    ''' </summary>
    Private Sub expandArrV0_C(ByRef arrTab As ArrayList, ByVal baseRC As Integer, ByVal insertNum As Integer, Optional ByVal insertBlankRow As Boolean = True)
        Dim c As Integer
        c = baseRC
        c = c + 1    '绝对值计算
        Dim sRow As ArrayList
        Dim sNewARow As Hashtable
        Dim i As Integer

        Dim TmpObj As Hashtable, r As Integer = -1, bMrg As Boolean
        Dim sC2 As String = ""
        For Each sRow In arrTab
            r = r + 1

            bMrg = False

            TmpObj = CloneObject(sRow(baseRC))
            If TmpObj.ContainsKey("colSpan") OrElse TmpObj.ContainsKey("mc") OrElse TmpObj.ContainsKey("mr") Then  '单元格混合更改
                bMrg = expandArrV0_setMergeC(TmpObj, arrTab, sRow, sC2, r, baseRC, insertNum)  '不计算展出，全部展出，因为是计算前全部展出，如果只展出一行，则整行所有值都没写入到D数组中
            End If

            If insertBlankRow Then
                TmpObj("v") = ""    '插入行所有值均为空
                appendProp(TmpObj, "txt", "")
                removeProp(TmpObj, "src")
                '展出后，需要将原行的值清除
                If TmpObj.ContainsKey("sOld") AndAlso TmpObj.Item("s") = editStyle.cantEdit Then
                    appendProp(TmpObj, "s", TmpObj.Item("sOld"))
                End If
            End If

            ' Inserting from the highest count down at one index means that, when a merge is
            ' involved, the column after baseRC gets mc+1, the next one mc+2, and so on.
            For i = insertNum To 1 Step -1
                sNewARow = CloneObject(TmpObj)
                If bMrg Then
                    sNewARow("mc") = sNewARow("mc") + i
                End If
                sRow.Insert(c, sNewARow)
            Next
        Next
    End Sub

    '处理扩行时的合并单元格，colspan已在数组中展出这里不用处理，只处理rowspan
    Private Sub expandArrV0_setMergeR(ByRef oCell As Hashtable, ByRef arrTab As ArrayList, ByRef arrTrOld As ArrayList, ByRef arrTrBase As ArrayList, ByRef sC As String, ByVal r As Integer, ByVal c As Integer, ByVal insNum As Integer)
        ' Updates the merge containing column c of base row r for insNum new rows. It extends the
        ' base cell's rowSpan, prepares the template row's mr, records the merged columns in sC
        ' and shifts mr for the merge rows below r. A column already listed in sC is skipped.
        If f_itemExists(c, sC, ",") Then
            Exit Sub
        End If
        Dim colSpanOr1 As Integer
        Dim j As Integer
        Dim iMerg As Integer
        Dim tmpObj As Hashtable, jBase As Hashtable
        ' If the copied cell is the merge base, its base is the cell in the original row, and the
        ' copy loses rowSpan and gets style -5. Otherwise the base lies mr rows above r.
        If oCell.ContainsKey("rowSpan") Then  '如果本行本列原单元格为合并基本格  记录添加基础格子到 sC变量
            jBase = arrTrOld.Item(c)
            oCell.Remove("rowSpan")

            appendProp(oCell, "s", -5)  '标识为从HTML添加的合并格，前台用于改变样式为不可编辑
        Else '如果本列原单元旭已合并，则方法上一列的值，取上一行记录 j=i-1 oCell.r
            jBase = arrTab.Item(r - oCell.Item("mr"))(c)
        End If

        jBase.Item("rowSpan") = jBase.Item("rowSpan") + insNum
        ' colSpanOr1 is the number of extra columns the merge spans; it is 0 when colSpan is
        ' absent.
        colSpanOr1 = getProp(jBase, "colSpan", 1) - 1
        ' When r holds the base, the template cells across the merge width get mr 0, so each
        ' copy's mr becomes its count once the insert loop adds it.
        If Not oCell.ContainsKey("mr") Then '取本数组所有行，如果是基本格则设置基本格的mr属性。  '如果是基本格，需要为值0，因为合并基础格在CLL在不需要增加1
            For j = 0 To colSpanOr1
                tmpObj = arrTrBase(c + j)
                appendProp(tmpObj, "mr", 0)
                arrTrBase.Item(c + j) = tmpObj
            Next
        End If


        If sC.Length > 0 Then sC = sC & ","
        sC = sC & c
        For j = 1 To colSpanOr1
            sC = sC & "," & (c + j)
        Next

        '插入的行
        Dim mr2nd As Integer = CInt(jBase("rowSpan") - oCell("mr") - 1 - insNum)
        For iMerg = 1 To mr2nd
            For j = 0 To colSpanOr1
                tmpObj = arrTab(r + iMerg)(c + j)
                tmpObj.Item("mr") = (tmpObj.Item("mr") + insNum)
            Next
        Next

    End Sub

#End Region
End Class
End Namespace
