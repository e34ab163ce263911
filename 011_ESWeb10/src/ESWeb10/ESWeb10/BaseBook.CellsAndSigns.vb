' Builds the per-cell property tables of a workbook view and keeps its signature records.
' ProcCellInTab_ walks the "t" elements of moTsNode and, for each field region, copies node
' attributes onto anchor cells through ProcCellInTab_setAtt_ and joins spans with setMergeCell.
' ProcOneCell_ later sets one cell's value and formatted text, adjusts its edit style for locking,
' unlocking or dropdowns, and pushes changed cells into mhResult through m_oPushResult. Picture
' and link values are resolved through the case_pic and case_link tables. Signature records are
' cached in m_oSignRcs: validSign checks them, SetSignContent stages them and SaveSign persists
' the staged ones.
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Xml
Imports System.IO
Imports ADODB
Imports CLDBCommon
#If Not asppgm Then
Imports ESSDF2Common
Imports eszip
Imports ESBarcode
Imports System.Drawing.Imaging
Imports ESBasePrint
#End If
Imports ESCore.DB.Tab
Imports ESCore.DB.Org
Imports ESWeb10.ESWeb10.inc
Imports ESCore.DB.DC
Imports ESCore.DB.SingleTab
Namespace ESWeb10.ESWeb10
	Partial Public Class BaseBook
		Public moFormat As ESFormat
		Dim thisBook As BookProp
		''' <summary>
		''' Grid of sheets indexed by zero-based sheet number; each sheet is indexed by row, then
		''' column, down to a Hashtable of cell properties such as "v", "txt", "s", "css".
		''' </summary>
		Public moArrV As ArrayList
		Public moTsNode As XmlElement
		Public moOptions As System.Xml.XmlElement
		''' <summary>
		''' Per-sheet entries indexed like moArrV; ProcOneCell_ reads their "isHide" item to keep
		''' hidden sheets out of the push.
		''' </summary>
		Public moSheetInfo As ArrayList
		''' <summary>
		''' When Nothing, merges and cell changes are applied to moArrV only and nothing is pushed.
		''' </summary>
		Public mhResult As Hashtable
		Dim thisConn As connInfo
        Dim m_oESTabs As ESRtTables
        Dim m_oTabs As xlTables
        Dim m_oDba As CLDBCommon.IDBAccessor
        Private m_oPushResult As IPushResult
        ''' <summary>
        ''' Signature records for the current record; validSign loads them lazily by RcId, and
        ''' SetSignContent creates an empty set if none is loaded.
        ''' </summary>
        Private m_oSignRcs As ESSignRcInfos

        ''' <summary>
        ''' Merges the inclusive rectangle (r1,c1)-(r2,c2): the top-left cell keeps its value and
        ''' gets rowSpan/colSpan, every other cell becomes a covered cell. Example: r1=2, c1=3,
        ''' r2=4, c2=3 gives rowSpan 3 and no colSpan on (2,3), with (3,3) getting mr=1 and (4,3)
        ''' getting mr=2.
        ''' </summary>
        Private Sub setMergeCell(ByVal sheetNo As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            Dim oSheet As Object = moArrV(sheetNo)
            Dim oHash As Hashtable = oSheet(r1)(c1) '第一个单元格
            ' A hidden anchor cancels the whole merge, so neither the anchor nor the covered cells
            ' are changed or pushed.
            If oHash.ContainsKey("s") AndAlso oHash.Item("s") = editStyle.VisibitiHidden Then Return
            '在扩展单元格中设置合并属性
            If r2 > r1 Then appendProp(oHash, "rowSpan", r2 - r1 + 1)
            If c2 > c1 Then appendProp(oHash, "colSpan", c2 - c1 + 1)
            '将合并的单元格输出到mhResult中
            If Not (mhResult Is Nothing) Then
                '合并的第一个单元格设置
                PushMerge(mhResult, sheetNo, r1, c1, getProp(oHash, "v", ""), getProp(oHash, "txt", ""), "", r2 - r1 + 1, c2 - c1 + 1, getProp(oHash, "css", ""))
            End If

            Dim oCells As ArrayList = moArrV(sheetNo)
            Dim r As Integer, c As Integer
            Dim rowIdx As Integer, colIdx As Integer
            Dim oRow As ArrayList
            Dim oCell As Hashtable
            For r = 0 To r2 - r1
                rowIdx = r1 + r
                '对被合并的单元格设置
                If rowIdx >= oCells.Count Then Exit For
                oRow = oCells(rowIdx)
                For c = 0 To c2 - c1
                    '第一个已经在上面处理
                    If r = 0 AndAlso c = 0 Then GoTo nextC1
                    colIdx = c1 + c
                    ' Columns past the end of this row are clipped the same way for this row only.
                    If colIdx >= oRow.Count Then Exit For
                    oCell = oRow(colIdx)
                    '合并的单元格类型：-5
                    appendProp(oCell, "s", -5)
                    ' Covered cells drop any value, text and spans, so a cell that anchored an
                    ' earlier merge does not keep a stale span.
                    removeProp(oCell, "v")
                    removeProp(oCell, "txt")
                    removeProp(oCell, "rowSpan")
                    removeProp(oCell, "colSpan")
                    ' mr/mc hold the offset back to the anchor; ProcOneCell_ skips any cell
                    ' carrying either key.
                    If r > 0 Then appendProp(oCell, "mr", r)
                    If c > 0 Then appendProp(oCell, "mc", c)
                    '将合并的单元格输出到mhResult中
                    If Not (mhResult Is Nothing) AndAlso (r > 0 OrElse c > 0) Then '第一个已经push过了
                        ' Covered cells are pushed with style -5 and zero spans so the client can
                        ' hide them.
                        PushMerge(mhResult, sheetNo, rowIdx, colIdx, "", "", (-5).ToString, 0, 0, "")
                    End If
nextC1:
                Next
            Next

        End Sub

        '从整表获取权限的方式设置单元格的属性(只在TsNode中）
        Private Sub ProcCellInTab_()
            Dim hasMergeCells As Boolean
            Dim jstr As String = ""
            Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, hm As Integer
            Dim i As Integer, j As Integer, r As Integer, c As Integer
            Dim FNode As System.Xml.XmlElement
            ' Each "t" element describes one table: "sh" is its one-based sheet, "s" picks the
            ' layout case below, and "ev"/"eh" are flags joined into the expandRC string; each
            ' child element is one field region.
            Dim nodes As XmlNodeList = moTsNode.GetElementsByTagName("t")
            Dim tNode As System.Xml.XmlElement
            Dim sheetNo As Integer, edStyle As Integer
            Dim ev As String, eh As String
            Dim tdStyle As editStyle
            For Each tNode In nodes
                ' With Option Strict Off the attribute string is converted for the subtraction,
                ' e.g. "3" becomes index 2 in moArrV.
                sheetNo = CInt(tNode.GetAttribute("sh") - 1)
                edStyle = CType(tNode.GetAttribute("s"), Integer)
                ev = tNode.GetAttribute("ev")
                eh = tNode.GetAttribute("eh")
                ' For example ev "1" and eh "0" give "10"; "00" is the value ProcCellInTab_setAtt_
                ' treats as nothing to add.
                jstr = ev + eh

                For Each FNode In tNode.ChildNodes
                    r1 = CType(FNode.GetAttribute("r1"), Integer)
                    c1 = CType(FNode.GetAttribute("c1"), Integer)
                    r2 = CType(FNode.GetAttribute("r2"), Integer)
                    c2 = CType(FNode.GetAttribute("c2"), Integer)
                    hm = CType(FNode.GetAttribute("hm"), Integer)

                    ' A region without its own "s" gets cantEdit for a read-only book and textbox
                    ' otherwise, written back to the node because ProcCellInTab_setAtt_ reads the
                    ' style from there.
                    tdStyle = CType(IIf(thisBook.IsReadOnly, editStyle.cantEdit, editStyle.textbox), editStyle)
                    If FNode.Attributes.GetNamedItem("s") Is Nothing OrElse
                        FNode.GetAttribute("s") = "" Then
                        FNode.SetAttribute("s", tdStyle)
                    Else
                        tdStyle = CType(FNode.GetAttribute("s"), editStyle)
                        ' In a read-only book any explicit style above -1 is forced to cantEdit;
                        ' negative styles are left as they are.
                        If thisBook.IsReadOnly And tdStyle > -1 Then
                            tdStyle = editStyle.cantEdit
                            FNode.SetAttribute("s", tdStyle)
                        End If
                    End If

                    Select Case edStyle

                        ' One anchor at (r1,c1) covers the whole region; the expand flags are not
                        ' applied in this case.
                        Case 1 '按行
                            hasMergeCells = (r2 > r1) Or (c2 > c1)
                            '第一列　(r1, c1)
                            ProcCellInTab_setAtt_(sheetNo, r1, c1, FNode, "00")
                            If hasMergeCells Then
                                setMergeCell(sheetNo, r1, c1, r2, c2)
                            End If

                        Case 2 '竖表
                            ' Each row gets its own anchor in column c1 merged across to c2.
                            ' Example: r1=5, r2=7, c1=2, c2=4 gives anchors (5,2), (6,2), (7,2),
                            ' each spanning 3 columns.
                            hasMergeCells = (c2 > c1)
                            For r = r1 To r2
                                '第一列　(r, c1)
                                ProcCellInTab_setAtt_(sheetNo, r, c1, FNode, jstr)
                                If hasMergeCells Then
                                    setMergeCell(sheetNo, r, c1, r, c2)
                                End If
                            Next

                        Case 3 '横表
                            ' Mirror of case 2: each column gets an anchor in row r1 merged down
                            ' to r2.
                            hasMergeCells = (r2 > r1)
                            For c = c1 To c2
                                '第一行　(r1, c)
                                ProcCellInTab_setAtt_(sheetNo, r1, c, FNode, jstr)
                                If hasMergeCells Then
                                    setMergeCell(sheetNo, r1, c, r2, c)
                                End If
                            Next

                        Case 4
                            ' hm values other than 0, 1 and 2 leave the region untouched, as do
                            ' "s" values outside 1 to 4 in the outer Select.
                            Select Case hm
                                Case 0 '不锁定
                                    ' Every cell of the region is set up separately and nothing is
                                    ' merged.
                                    hasMergeCells = False
                                    jstr = ev + eh
                                    For i = r1 To r2
                                        For j = c1 To c2
                                            ProcCellInTab_setAtt_(sheetNo, i, j, FNode, jstr)
                                        Next
                                    Next
                                Case 1 '按行
                                    hasMergeCells = c2 > c1
                                    ' Row-wise like case 2, but only the "ev" flag is kept in the
                                    ' expand string.
                                    jstr = ev + "0"
                                    For i = r1 To r2
                                        '第一列　(i, c1)
                                        ProcCellInTab_setAtt_(sheetNo, i, c1, FNode, jstr)
                                        If hasMergeCells Then
                                            setMergeCell(sheetNo, i, c1, i, c2)
                                        End If
                                    Next
                                Case 2 '按列
                                    hasMergeCells = r2 > r1
                                    ' Column-wise like case 3, but only the "eh" flag is kept in
                                    ' the expand string.
                                    jstr = "0" + eh
                                    For j = c1 To c2
                                        '第一行　(r1, j)
                                        ProcCellInTab_setAtt_(sheetNo, r1, j, FNode, jstr)
                                        If hasMergeCells Then
                                            setMergeCell(sheetNo, r1, j, r2, j)
                                        End If
                                    Next
                            End Select
                    End Select
                Next
            Next

        End Sub

        '内部使用
        Private Sub ProcCellInTab_setAtt_(ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByRef FNode As XmlElement, Optional ByVal expandRC As String = "00")

            ' Copies the attributes of field node FNode onto the cell at (sh,r,c); cells whose
            ' final style is negative get only bt, link, css, s, fid and multi.
            Dim oSheet As Object = moArrV(sh)
            Dim oHash As Hashtable = oSheet(r)(c)
            Dim ExtendRC As String
            Dim fFldId As String
            Dim tdStyle As editStyle

            Dim oFld As ESRtFldStd
            Dim o2dStd As ESStd2dBarCode
            Dim oRepo As ESStd2dBarCodeRepo

            Dim oFld2 As xlField

            fFldId = FNode.GetAttribute("i")
            ' "bt" is handled only when present and non-empty; isUrl wins over isFp, and only then
            ' is the field definition consulted.
            If FNode.Attributes.GetNamedItem("bt") Is Nothing OrElse
                FNode.GetAttribute("bt") = "" Then
            Else
                If FNode.GetAttribute("isUrl") = "1" Then
                    appendProp(oHash, "bt", 20) '超链接
                ElseIf FNode.GetAttribute("isFp") = "1" Then
                    appendProp(oHash, "bt", 21)
                Else
                    '20150202
                    oFld2 = m_oTabs.GetFld(CInt(fFldId))
                    If (oFld2.Is2dBarcode) Then
                        o2dStd = New ESStd2dBarCode
                        oRepo = New ESStd2dBarCodeRepo
                        oRepo.Connect(Me.thisConn.m_stateForEsCore3, "", "")
                        o2dStd = oRepo.GetOne(oFld2.StdId)
                        appendProp(oHash, "fld2dBarCodeType", o2dStd.CodeType)
                        ' bt comes from the field's 2D barcode standards: UseTypeOf2dBarcode 2
                        ' gives 22 plus barcodemia, 1 gives 23; other values set no bt, and with
                        ' several matches the last one wins.
                        For Each oFld In oFld2.m_oFldStdList
                            If oFld.StdType = CESEnum_StdType.std2dBarcode Then '二维码
                                If oFld.UseTypeOf2dBarcode = 2 Then '二维码填充
                                    appendProp(oHash, "bt", 22)
                                    appendProp(oHash, "barcodemia", oFld.BarcodeMia)
                                ElseIf oFld.UseTypeOf2dBarcode = 1 Then '监控点二维码
                                    appendProp(oHash, "bt", 23)
                                End If
                            End If
                        Next
                    Else
                        appendProp(oHash, "bt", FNode.GetAttribute("bt"))
                    End If
                End If
            End If

            If thisBook.LinkFlds <> "" Then
                ' Marks the cell as a link when its field id appears in the comma-separated
                ' LinkFlds list.
                If f_itemExists(fFldId, thisBook.LinkFlds, ",") Then
                    appendProp(oHash, "link", fFldId)
                End If
            End If

            ExtendRC = FNode.GetAttribute("xl")
            If (ExtendRC.Length > 0) Then
                appendProp(oHash, "css", ExtendRC)
            End If

            '20150422 恢复为非标准字段
            If oHash.ContainsKey("s") AndAlso oHash("s") <= editStyle.hiddenV Then
                ' An existing cell style at or below hiddenV is kept; otherwise the node style,
                ' always filled by ProcCellInTab_, is written to the cell.
                tdStyle = CType(oHash("s"), editStyle)
            Else
                tdStyle = CType(FNode.GetAttribute("s"), editStyle)
                appendProp(oHash, "s", CInt(tdStyle))
            End If

            ' fid is set for every cell, including hidden ones, before the early return below.
            appendProp(oHash, "fid", fFldId)

            '20150331
            If FNode.Attributes.GetNamedItem("multi") Is Nothing OrElse
                FNode.GetAttribute("multi") = "" Then
            Else
                appendProp(oHash, "multi", FNode.GetAttribute("multi"))
            End If

            ' Negative styles stop here, so such cells get no expand flags, sn, mia or st.
            If tdStyle <= -1 Then Return

            If expandRC <> "00" Then
                appendProp(oHash, "e", expandRC)
            End If

            If FNode.Attributes.GetNamedItem("sn") Is Nothing OrElse
                FNode.GetAttribute("sn") = "" Then
            Else
                appendProp(oHash, "sn", FNode.GetAttribute("sn"))
            End If

            ' mia is copied only when it is exactly "1", so a dropdown-type cell's mia is changed
            ' only in that case.
            If tdStyle = editStyle.dropdown OrElse
                tdStyle = editStyle.tree OrElse
                tdStyle = editStyle.List Then
                'mod 20140219 原因: 如果不是混合录入，则不能干预下拉方式.
                If FNode.Attributes.GetNamedItem("mia") Is Nothing OrElse
                    FNode.GetAttribute("mia") <> "1" Then
                Else
                    appendProp(oHash, "mia", FNode.GetAttribute("mia"))
                End If
            End If
            If tdStyle = editStyle.tree OrElse
                tdStyle = editStyle.List Then
                ' For tree and List styles, sn is replaced by "tree,i", e.g. tree "12" and i "34"
                ' give "12,34", overriding any sn copied above.
                appendProp(oHash, "sn", FNode.GetAttribute("tree") & "," & FNode.GetAttribute("i")) '20150609
            End If

            If FNode.Attributes.GetNamedItem("st") Is Nothing OrElse
                FNode.GetAttribute("st") = "" Then
            Else
                appendProp(oHash, "st", FNode.GetAttribute("st"))
            End If
        End Sub

#Region "拷贝过来的方法"
        ''' <summary>
        ''' Sets one cell's value through ProcOneCell_SetV_, then, when the book is visible, may
        ''' change its style (at most one of dropdown, lock, clear-dropdown or restore applies per
        ''' call, in that order) and pushes the cell if its value or style changed.
        ''' </summary>
        Private Sub ProcOneCell_(ByRef oCell As Hashtable, ByVal v As String, ByVal f As xlField,
          ByVal CallOnOpenCase As Boolean, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer,
        Optional ByVal doLock As Boolean = False, Optional ByVal createdropdown As Boolean = False,
        Optional ByVal sn As String = "", Optional ByVal mia As Integer = 0,
        Optional ByVal doUnlock As Boolean = False, Optional ByVal clearDD As Boolean = False,
        Optional ByRef valChged As Boolean = False, Optional ByVal callForDecode As Boolean = False,
        Optional ByVal nullLock As Boolean = False, Optional ByVal unLock As Boolean = False)
            Dim cellChg As Boolean
            Dim fldchg As Boolean
            Dim fldId As String
            Dim basetype As Integer
            Dim fldValue As String, src As String
            Dim humanvalue As String

            ' Covered cells of a merge are skipped; only the anchor holds a value.
            If oCell.ContainsKey("mr") Then
                '被合并的非第一个单元格，不处理
                Exit Sub
            Else
                If oCell.ContainsKey("mc") Then
                    '被合并的非第一个单元格，不处理
                    Exit Sub
                End If
            End If

            '20160706 已经签名过的单元格不允许编辑了
            If v <> "" AndAlso Not thisBook.IsReadOnly AndAlso f.IsSignature AndAlso Not Me.validSign(f) Then
                ' In an editable book, a signature field with a value whose signature does not
                ' validate has its value replaced by the resource text before it is stored.
                v = Global.ESWeb10.Resources.res.S01097
            End If

            '设置单元格的值(只设置格式化后的txt的值)
            ProcOneCell_SetV_(oCell, v, f, CallOnOpenCase, sh, r, c, cellChg, createdropdown, mia, sn)
            ' The change flag left by ProcOneCell_SetV_ is returned through valChged before
            ' callForDecode can force it.
            valChged = cellChg

            ' callForDecode forces reformatting and a push even when the value did not change.
            If callForDecode Then cellChg = True

            ' For an invisible book only the value is set: no style change, formatting or push.
            If Not thisBook.Visible Then Exit Sub

            '不处理已经上锁的单元格。由于只能上50行,在取消行锁的时候会有影响;20140326
            Dim cellstyle As editStyle = oCell("s")
            ' Styles -3 and below count as locked and are never restyled here; for example -1 and
            ' -2 are still open to lock and unlock.
            Dim isLocked As Boolean = If(cellstyle.ToString = "" OrElse cellstyle > -3, 0, 1)
            If Not isLocked Then

                fldchg = False

                If createdropdown AndAlso sn.Length > 0 Then
                    cellstyle = editStyle.dropdown
                    fldchg = True

                    appendProp(oCell, "sn", sn)
                    appendProp(oCell, "mia", mia)
                ElseIf doLock Then
                    '当有值时才锁定单元格 2014-02-20
                    If Not String.IsNullOrEmpty(v) OrElse nullLock Then
                        If cellstyle > -1 Then
                            cellstyle = editStyle.cantEdit
                            fldchg = True
                        End If
                    End If
                ElseIf clearDD AndAlso doUnlock Then
                    ' Clearing a dropdown falls back to textbox when the field itself is a
                    ' dropdown, since restoring its own style would bring the dropdown back.
                    If cellstyle = editStyle.dropdown Then
                        If f.EditStyle = editStyle.dropdown Then
                            cellstyle = editStyle.textbox
                        Else
                            cellstyle = f.EditStyle
                        End If
                        fldchg = True
                    End If
                ElseIf doUnlock AndAlso oCell.ContainsKey("sOld") Then
                    ' Restores the style saved by an earlier lock; a restored dropdown re-enables
                    ' createdropdown with the cell's sn so the push rebuilds the list. sOld is
                    ' removed either way.
                    If cellstyle <> oCell.Item("sOld") Then
                        '恢复原值
                        cellstyle = oCell.Item("sOld")

                        If cellstyle = editStyle.dropdown Then
                            createdropdown = True
                            sn = getProp(oCell, "sn")
                        End If

                        fldchg = True
                    End If
                    oCell.Remove("sOld")
                End If

                '20150216 
                If fldchg Then
                    ' The original style is saved only on the first change, so repeated locks
                    ' still restore the style the cell had before any of them.
                    If Not doUnlock AndAlso Not oCell.ContainsKey("sOld") Then
                        If oCell.ContainsKey("s") Then
                            oCell.Add("sOld", CInt(oCell("s")))
                        End If
                    End If
                    appendProp(oCell, "s", CInt(cellstyle))
                End If

                '20160318 add 'unLock   xl 2013 当从公式变文本会自动解锁，所以此处需要
                If unLock AndAlso oCell.Item("s") = editStyle.cantEdit Then
                    ' Because unLock is tested after the branches above, a cell locked in this
                    ' call can be reopened at once, with its style taken from the field's StdType.
                    cellstyle = ExcelView.stdType2TdStyle(f.StdType)
                    If Not oCell.ContainsKey("sOld") Then
                        If oCell.ContainsKey("s") Then
                            oCell.Add("sOld", CInt(oCell("s")))
                        End If
                    End If
                    fldchg = True
                    appendProp(oCell, "s", CInt(cellstyle))
                End If
            End If

            '格式化传回的txt
            fldValue = v
            ' Starts from the new value when it changed, otherwise from the cell's current text,
            ' with v as fallback.
            humanvalue = CStr(IIf(cellChg, fldValue, getProp(oCell, "txt", v)))
            fldId = f.fldId
            basetype = f.BaseType
            src = ""
            If CallOnOpenCase OrElse cellChg Then

                '将原值转换为格式化txt
                If (Not String.IsNullOrEmpty(fldValue)) AndAlso
                    (basetype <> 7 AndAlso basetype <> 6) Then
                    Me.moFormat.getValByStyle(fldId, fldValue, humanvalue)
                End If

                ' The DisplayZeros option applies only when the runtime type is exactly BaseBook,
                ' not a subclass; a numeric zero such as "0" or "0.00" then shows as an empty
                ' text.
                If TypeName(Me) = "BaseBook" Then
                    Dim dsz As String = PubWeb.GetWorkBookOptions(moOptions, "view/window", "DisplayZeros")
                    If dsz = "False" AndAlso IsNumeric(v) Then
                        humanvalue = IIf(v = 0, "", humanvalue)
                    End If
                End If

                appendProp(oCell, "txt", humanvalue)
                ' A locked cell still has its txt updated, but the method returns before the push
                ' except for the WeChat, iOS and Android login types.
                If isLocked Then
                    ' Locked cells are not pushed to the browser unless the login is from WeChat, iOS or Android.
                    If Not (Me.thisConn.loginType = CESEnum_LoginType.logWx Or Me.thisConn.loginType = CESEnum_LoginType.logIOS Or Me.thisConn.loginType = CESEnum_LoginType.logAndroid) Then
                        Exit Sub
                    End If
                ElseIf basetype = 6 Then
                    If fldValue <> "" Then
                        ProcOneCell_pic_(oCell, fldValue, r, c)
                    End If
                    src = getProp(oCell, "src", "")
                ElseIf basetype = 7 Then
                    If fldValue <> "" Then
                        ProcOneCell_link_(oCell, fldValue, r, c)
                        ' For links the cell text becomes the link caption set by
                        ' ProcOneCell_link_.
                        humanvalue = getProp(oCell, "txt", "")
                    End If
                    src = getProp(oCell, "src", "")
                End If
            End If

            ' A push needs a result table, a visible sheet and a value or style change; the style
            ' is sent only when this call changed it, otherwise as an empty string.
            If Not (mhResult Is Nothing) Then
                '20150328 获取sheet隐藏的属性,隐藏的工作表的数据不需要发送到前台.
                If CBool(Not moSheetInfo(sh).Item("isHide")) Then
                    '20150511 当修改的为sn列表数据源时，表单打开时处理下拉才会有数据 
                    If cellChg OrElse fldchg Then
                        m_oPushResult.PushCell(mhResult, sh, r, c, basetype, fldId, fldValue, humanvalue, _
                        createdropdown, CStr(IIf(fldchg, cellstyle, "")), sn, mia, src)
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Checks that a signed field's protected content still matches the current values of the
        ''' fields it covers; the records are loaded once per instance and reused from m_oSignRcs.
        ''' </summary>
        Private Function validSign(ByVal f As xlField) As Boolean
            Dim oRep As ESSignRcRepo
            If Me.m_oSignRcs Is Nothing Then
                oRep = New ESSignRcRepo()
                oRep.Connect(thisConn.m_stateForEsCore3, "", "")
                Me.m_oSignRcs = oRep.GetListByRcId(Me.thisBook.RcId)
            End If
            Dim oSign As ESSignRcInfo = m_oSignRcs.Item(f.LocalName)
            If oSign Is Nothing Then
                ' A field with no signature record never validates, so ProcOneCell_ replaces its
                ' value.
                Return False
            End If
            Dim oCESM As New cESM
            oCESM.Connect(Me.thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            Dim newV As Object = ""
            ' Bound field ids come from the record itself, or, when it has none but has protected
            ' content, from the first standard of the field definition in table "T" plus the table
            ' id.
            If oSign.BindRtfIds <> "" Then
                newV = oCESM.GetSignFldsValues(Me.thisBook.kk, Me.thisBook.RtId, oSign.BindRtfIds)
            ElseIf oSign.ProtectContent <> "" Then
                Dim t3 As xlTable = CType(f.Parent, xlTable)
                Dim eOFld As ESRtField = m_oESTabs.Item("T" & t3.tabId).Fields.Item(f.LocalName)
                newV = oCESM.GetSignFldsValues(Me.thisBook.kk, Me.thisBook.RtId, eOFld.FldStdList(0).FldSign.BindRtfIds)
            End If
            Return newV.Equals(oSign.ProtectContent)
        End Function
#End Region
#Region "签名"

        ''' <summary>
        ''' Stages a signature record for field fId under key "F" plus the id, replacing any earlier
        ''' entry and marking it changed; nothing is written to the database until SaveSign.
        ''' </summary>
        Public Function SetSignContent(ByVal fId As Integer, ByVal rttId As Integer, ByVal SignId As Integer) As Boolean
            Dim oCESM As New cESM

            Dim s1 As String = ""
            Dim b1 As Boolean = False
            Dim x1 As xlRng = Nothing
            ' xl_2_localDb runs before the record is staged, with locally created arguments that
            ' are not read afterwards.
            xl_2_localDb(s1, b1, x1)
            If Me.m_oSignRcs Is Nothing Then
                Me.m_oSignRcs = New ESSignRcInfos
            End If
            Dim oSign As ESSignRcInfo = New ESSignRcInfo()
            oSign.RtfId = fId
            oSign.RtId = Me.thisBook.RtId
            oSign.RttId = rttId
            oSign.SignId = SignId
            oSign.changed = True
            If m_oSignRcs.ContainsKey("F" & oSign.RtfId.ToString) Then
                m_oSignRcs.Remove("F" & oSign.RtfId.ToString)
            End If
            m_oSignRcs.Add("F" & oSign.RtfId.ToString, oSign, 0)
            Return True
        End Function

        ''' <summary>
        ''' Linear search over all tables and fields; the first table owning rtfId sets rttId, and
        ''' with no match rttId keeps its incoming value.
        ''' </summary>
        Public Sub GetRttId(ByVal rtfId As Integer, ByRef rttId As Integer)
            For Each ot As ESRtTable In Me.m_oESTabs
                For Each oFld As ESRtField In ot.Fields
                    If oFld.Id = rtfId Then
                        rttId = ot.Id
                        Return
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Persists every staged signature: each changed record gets the current record id, its
        ''' bound field ids from the field's first standard, and the current values of those fields
        ''' as ProtectContent.
        ''' </summary>
        Public Function SaveSign() As Boolean
            Dim bOK As Boolean
            Dim oCESM As cESM
            If Not Me.m_oSignRcs Is Nothing Then
                If Me.m_oSignRcs.Count > 0 Then
                    oCESM = New cESM
                    Dim sBindRtfIds As String
                    Dim oFld As ESRtField

                    Dim oRep As ESSignRcRepo
                    oRep = New ESSignRcRepo()
                    oRep.Connect(thisConn.m_stateForEsCore3, "", "")
                    For Each oSign0 As ESSignRcInfo In Me.m_oSignRcs
                        ' RcId is assigned to every cached record, changed or not, but only
                        ' changed ones are saved.
                        oSign0.RcId = Me.thisBook.RcId
                        If oSign0.changed = True Then '只保存有修改的签名内容

                            ' Records staged through SetSignContent are found by the "T"&RttId and
                            ' "F"&RtfId keys, so RttId must match a loaded table.
                            oFld = m_oESTabs.Item("T" & oSign0.RttId).Fields.Item("F" & oSign0.RtfId)
                            sBindRtfIds = oFld.FldStdList(0).FldSign.BindRtfIds
                            oCESM.Connect(Me.thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
                            oSign0.ProtectContent = oCESM.GetSignFldsValues(Me.thisBook.kk, Me.thisBook.RtId, sBindRtfIds)
                            oSign0.BindRtfIds = sBindRtfIds
                            ' A failed save raises the repository's error number and description
                            ' to the caller.
                            If Not oRep.Save(oSign0) Then
                                Err.Raise(oRep.errnumber, , oRep.errdescription)
                                Return False
                            End If
                            ' Clearing the flag keeps a second SaveSign from saving the same
                            ' record again.
                            oSign0.changed = False
                        End If
                    Next
                End If
            End If
            ' Also returned when there is nothing to save.
            Return True
        End Function
#End Region
#Region "处理图片及超链接"
        '2012-11-20 从ProcOneCell过来

        Private Sub ProcOneCell_pic_(ByRef oCell As Hashtable, ByVal v As String, ByVal r As Integer, ByVal c As Integer)
            ' Looks up the picture row for this case key and value name; with no row the cell gets
            ' no src and nothing is updated.
            Dim ors As CLDBCommon.IESRecordset
            Dim oParams = New CLDBCommon.cESParams
            Dim creP As CLDBCommon.cESParams
            Dim strPath As String
            oParams.SetText(0, "kk", Me.thisBook.kk)
            oParams.SetText(1, "name", v)
            ors = m_oDba.SelectTable("case_pic", "path", oParams)
            Using ors

                If ors.eof Then
                    Exit Sub
                End If
                strPath = ors.fields("path", "")
                ' Keeps only the file name after the last backslash and serves it from ../chart/,
                ' e.g. "C:\img\a.png" becomes "../chart/a.png".
                strPath = Mid(strPath, InStrRev(strPath, "\") + 1)
                strPath = "../chart/" & strPath
                appendProp(oCell, "src", strPath) '2017-02-24 
            End Using
            '更新case_pic中的行号、列号
            creP = New CLDBCommon.cESParams()
            creP.SetInt(0, "r", r)
            creP.SetInt(1, "c", c)
            Dim uprN As Integer?
            ' Records the cell position on the matching case_pic rows, reusing the same kk/name
            ' parameters as the filter.
            m_oDba.UpdateTable("case_pic", creP, oParams, , , uprN)
        End Sub

        ''' <summary>
        ''' Resolves a link value through case_link into a src and a caption for the cell, then
        ''' records the cell position on the matching rows.
        ''' </summary>
        Private Sub ProcOneCell_link_(ByRef oCell As Hashtable, ByVal v As String, ByVal r As Integer, ByVal c As Integer)
            Dim ors As CLDBCommon.IESRecordset
            Dim oParams = New CLDBCommon.cESParams
            Dim creP As CLDBCommon.cESParams
            Dim strPath As String
            Dim strCaption As String
            oParams.SetText(0, "kk", Me.thisBook.kk)
            oParams.SetText(1, "name", v)
            strPath = ""
            strCaption = ""
            ors = m_oDba.SelectTable("case_link", "path,type,display", oParams)
            Using ors
                If ors.eof Then
                    Exit Sub
                End If
                strPath = ors.fields("path", "")


                ' Paths containing "http:" and rows of type "@URL" are kept as they are; other
                ' paths are turned into ../chart/ file references as for pictures.
                If InStr(strPath.ToLower, "http:") <= 0 Then
                    If ors.fields("type", "") = "@URL" Then
                    Else
                        strPath = Mid(strPath, InStrRev(strPath, "\") + 1)
                        strPath = "../chart/" & strPath
                    End If
                End If
                strCaption = ors.fields("display", "")
            End Using
            ' An empty display text falls back to the path, so the cell never shows an empty
            ' caption for a found link.
            strCaption = CStr(IIf(strCaption = "", strPath, strCaption))

            appendProp(oCell, "src", strPath)
            appendProp(oCell, "txt", strCaption) '2017-02-24 
            '更新case_link中的行号、列号
            creP = New CLDBCommon.cESParams()
            creP.SetInt(0, "r", r)
            creP.SetInt(1, "c", c)
            Dim uprN As Integer?
            ' Updates r and c on the case_link rows matching kk and name, the same filter as the
            ' lookup.
            m_oDba.UpdateTable("case_link", creP, oParams, , , uprN)
        End Sub

#End Region

    End Class

End Namespace
