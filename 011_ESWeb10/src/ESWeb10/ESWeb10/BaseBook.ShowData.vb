' Builds each sheet's in-memory cell grid (moArrV), works out sheet extents from the XML layout,
' and loads a case's stored table records into that grid. Update drives the refresh: it sets row
' heights and processes cells, clears the case's waiting flag, loads data, then recalculates
' formulas and applies data validation. Loading is chosen per table by style: showData_1_,
' showData_n_ or showData_match. showData_getRs builds the recordset for the case key kk. Rules
' fired per table fill strings that decide whether auto-id and encoding calls run once all tables
' are done.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports CLDBCommon
Imports CLDBCommon.IDBAccessor
Imports System.Data.SqlClient
Imports ADODB
Imports ClESNfs
Imports ESCalCln10
Imports ESCalCln10.clsCalCln
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports ESCAL3.ESCAL3
Imports ICSharpCode.SharpZipLib.GZip
Imports Microsoft.VisualBasic
Imports System.Web
Imports ESWeb10.ESWeb10.inc
Namespace ESWeb10.ESWeb10

Partial Public Class BaseBook

    ''' <summary>
    ''' Width given to the top-left corner header cell in Clear when the sheet shows its row/column
    ''' headers.
    ''' </summary>
    Private Const cstHeaderWidth As String = "38px"

    ''' <summary>
    ''' Computes the sheet's row and column extents as the largest of the sheet node's own range and
    ''' every range that ends further out. The sheet range is end index plus one: c1=1, cn=10 gives
    ''' cn=10, then 11. Table nodes in moTsNode, pc nodes under moFcsAllRoot (r2/c2 and r2_n/c2_n)
    ''' and nodes under WebContent/pics can each push the result higher.
    ''' </summary>
    Private Sub GetMaxRowCol(shNode As XmlElement, no As Integer, ByRef rn As Integer, ByRef cn As Integer)

        cn = CLng(shNode.GetAttribute("c1")) + CLng(shNode.GetAttribute("cn")) - 1
        rn = CLng(shNode.GetAttribute("r1")) + CLng(shNode.GetAttribute("rn")) - 1

        ' An empty sheet (computed end row or column 0) leaves rn/cn at 0 and skips the scans
        ' below.
        If rn = 0 Or cn = 0 Then Exit Sub

        rn = Math.Max(rn + 1, 0)
        cn = Math.Max(cn + 1, 0)

        Dim idx As Integer

        Dim oTsTpNode, oTsCsNode, oPicsNode As XmlElement

        ' The XPath picks a same-sheet t node whose r2 is not smaller than any preceding or
        ' following same-sheet sibling's r2, so it selects the largest r2. The c2 query below
        ' follows the same pattern.
        oTsTpNode = moTsNode.SelectSingleNode("t[@sh='" & no & "' and not(@r2 < preceding-sibling::t[@sh='" & no & "']/@r2) and not(@r2 < following-sibling::t[@sh='" & no & "']/@r2)]")
        If Not (oTsTpNode Is Nothing) Then
            rn = Math.Max(rn, CLng(oTsTpNode.GetAttribute("r2")))
        End If
        oTsTpNode = moTsNode.SelectSingleNode("t[@sh='" & no & "' and not(@c2 < preceding-sibling::t[@sh='" & no & "']/@c2) and not(@c2 < following-sibling::t[@sh='" & no & "']/@c2)]")
        If Not (oTsTpNode Is Nothing) Then
            cn = Math.Max(cn, CLng(oTsTpNode.GetAttribute("c2")))
        End If

        ' moFcsAllRoot may be Nothing, in which case pc nodes add nothing to the extents.
        oTsCsNode = moFcsAllRoot
        If Not (oTsCsNode Is Nothing) Then
            ' Only pc nodes with a positive bound take part. The _n attributes are checked
            ' separately below, and either kind can raise the maximum.
            oTsTpNode = oTsCsNode.SelectSingleNode(".//pc[@sh='" & no & "' and @r2>0 and not(@r2 < preceding::pc[@sh='" & no & "' and @r2>0]/@r2) and not (@r2 <following::pc[@sh='" & no & "' and @r2>0]/@r2)]")
            If Not (oTsTpNode Is Nothing) Then
                rn = Math.Max(rn, CLng(oTsTpNode.GetAttribute("r2")))
            End If
            oTsTpNode = oTsCsNode.SelectSingleNode(".//pc[@sh='" & no & "' and @c2>0 and not(@c2 < preceding::pc[@sh='" & no & "' and @c2>0]/@c2) and not (@c2 <following::pc[@sh='" & no & "' and @c2>0]/@c2)]")
            If Not (oTsTpNode Is Nothing) Then
                cn = Math.Max(cn, CLng(oTsTpNode.GetAttribute("c2")))
            End If

            oTsTpNode = oTsCsNode.SelectSingleNode(".//pc[@sh='" & no & "' and @r2_n>0 and not(@r2_n < preceding::pc[@sh='" & no & "' and @r2_n>0]/@r2_n) and not(@r2_n < following::pc[@sh='" & no & "' and @r2_n>0]/@r2_n)]")
            If Not (oTsTpNode Is Nothing) Then
                rn = Math.Max(rn, CLng(oTsTpNode.GetAttribute("r2_n")))
            End If
            oTsTpNode = oTsCsNode.SelectSingleNode(".//pc[@sh='" & no & "' and @c2_n>0 and not(@c2_n < preceding::pc[@sh='" & no & "' and @c2_n>0]/@c2_n) and not(@c2_n < following::pc[@sh='" & no & "' and @c2_n>0]/@c2_n)]")
            If Not (oTsTpNode Is Nothing) Then
                cn = Math.Max(cn, CLng(oTsTpNode.GetAttribute("c2_n")))
            End If

        End If
        ' Picture nodes are matched on any element name with the sheet's sh attribute, and can
        ' also widen the range.
        oPicsNode = moTpRoot.SelectSingleNode("WebContent/pics")
        If Not (oPicsNode Is Nothing) Then
            oTsTpNode = oPicsNode.SelectSingleNode(".//*[@sh='" & no & "' and @r2>0 and not(@r2 < preceding::pc[@sh='" & no & "' and @r2>0]/@r2) and not (@r2 <following::pc[@sh='" & no & "' and @r2>0]/@r2)]")
            If Not (oTsTpNode Is Nothing) Then
                rn = Math.Max(rn, CLng(oTsTpNode.GetAttribute("r2")))
            End If
            oTsTpNode = oPicsNode.SelectSingleNode(".//*[@sh='" & no & "' and @c2>0 and not(@c2 < preceding::pc[@sh='" & no & "' and @c2>0]/@c2) and not (@c2 <following::pc[@sh='" & no & "' and @c2>0]/@c2)]")
            If Not (oTsTpNode Is Nothing) Then
                cn = Math.Max(cn, CLng(oTsTpNode.GetAttribute("c2")))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds moArrV from moSheetInfo as a three-level list: sheet, then row, then cell
    ''' Hashtable. Row 0 and column 0 act as headers. Bounds are inclusive, so a sheet with rows=3
    ''' and cols=2 gets 4 rows of 3 cells, and data rows start at index 1.
    ''' </summary>
    Private Sub Clear()

        Dim oArrR, oP As ArrayList

        Dim lRows As Boolean
        Dim j, MaxRN, MaxCN, i, no As Integer
        Dim pr, cellP As Hashtable
        Try
            moArrV.Clear()
            For i = 0 To moSheetInfo.Count - 1
                oArrR = New ArrayList
                moArrV.Add(oArrR)
                pr = moSheetInfo(i)
                lRows = pr("isHide")
                For j = 0 To pr("rows")
                    oP = New ArrayList
                    oArrR.Add(oP)
                    For no = 0 To pr("cols")
                        cellP = New Hashtable
                        cellP.Add("v", "")
                        oP.Add(cellP)
                        ' The corner cell is hidden with zero width when DisplayHeader is false.
                        ' Otherwise it only gets the fixed header width.
                        If j = 0 And no = 0 Then
                            If Not pr("DisplayHeader") Then
                                appendProp(cellP, "txt", "")
                                appendProp(cellP, "width", "0pt")
                                appendProp(cellP, "css", "xlHidden")
                            Else
                                appendProp(cellP, "width", cstHeaderWidth)
                            End If
                        ElseIf j = 0 Then
                            ' Header row cells get the column label from ColCombiner and the
                            ' sheet's common column width. Header column cells get the row number
                            ' as text.
                            appendProp(cellP, "txt", ColCombiner(no))
                            appendProp(cellP, "width", pr("ColWidth"))
                        ElseIf no = 0 Then
                            appendProp(cellP, "txt", j.ToString)
                        End If
                        ' A sheet flagged isHide marks every cell, headers included, with the
                        ' display-none style.
                        If lRows Then
                            appendProp(cellP, "s", editStyle.DisplayNone)
                        End If
                    Next
                Next
            Next

        Catch ex As XmlException
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Does nothing for a book that is not visible. Otherwise it empties the four row/column
    ''' collections before refilling them from each child of moBkRoot, so calling it again does not
    ''' pile up stale entries.
    ''' </summary>
    Private Sub GetRowsColsInfo()
        If Not thisBook.Visible Then
            Exit Sub
        End If
        Dim i As XmlElement
        Dim xattr As XmlAttribute

        Me.m_oRowsHidden.Clear()
        Me.m_oRowsNotstd.Clear()
        m_oRowsStd.Clear()
        m_oColsHidden.Clear()
        For Each i In moBkRoot.ChildNodes
            Me.GetRowsHeightInfo(i)
            Me.GetColsWidthInfo(i)
        Next

    End Sub

    ''' <summary>
    ''' Row heights and table cell processing only apply to a visible book, but ProcCellInCs_ runs
    ''' either way. Data loading comes after cell processing and before formulas, so formulas see
    ''' the loaded values.
    ''' </summary>
    Private Sub Update(ByVal ChangedFlds As String)
        Dim rn As Integer
        Dim i As XmlElement
        Dim xattr As XmlAttribute
        Dim pars As cESParams
        Dim caseName As String
        Dim strsql As String

        If thisBook.Visible Then
            For Each i In moBkRoot.ChildNodes
                Me.setRowsHeight(i)
            Next
        End If
        If thisBook.Visible Then
            Call ProcCellInTab_()
        End If
        ProcCellInCs_()

        '----清除案件上的案件队列中
        If Not thisBook.IsReadOnly Then
            ' A writable open resets waiting from 1 to 0 for this case's kk. Read-only opens leave
            ' the flag untouched.
            strsql = "update case_dd set waiting=0 where kk=? and waiting=1"
            pars = New cESParams()
            pars.SetText(0, "kk", thisBook.kk)
            m_oDba.ExecSql(strsql, pars)
        End If


        ' A new case loads only the tables listed in ChangedFlds, and a new case with an empty
        ' list loads nothing. An existing case loads every table through showDataOnOpenCase_ with
        ' CallOnOpenCase set.
        If thisBook.IsNew AndAlso (ChangedFlds.Length > 0) Then
            showDataOnFlds(ChangedFlds, False, , , , )
        ElseIf Not thisBook.IsNew Then
            showDataOnOpenCase_(True)
        End If
        Call calFomulasOnPageLoad(False)

        If thisBook.Visible Then Call ProcCellDataValidation(Me.moDvsAllRoot)
    End Sub
    Private Function calAllFormulas_() As Boolean
        Return thisBookIsNewOrTransWi_()
    End Function

#Region "显示数据"
    ''' <summary>
    ''' And binds tighter than Or, so this is IsNew Or (WiId non-empty And isFirst&lt;&gt;0 And
    ''' IsNewWi). Or/And do not short-circuit, so all parts are evaluated.
    ''' </summary>
    Private Function thisBookIsNewOrTransWi_() As Boolean

        Return (thisBook.IsNew Or thisBook.WiId <> "" And thisBook.isFirst <> 0 And thisBook.IsNewWi = True)
    End Function

    Friend Sub showDataOnFlds(flds As String, Optional CallByOpenCase As Boolean = True, Optional withmark As Boolean = False, Optional callForShowAutoId As Boolean = False, Optional callForEncode As Boolean = False, Optional callForDecode As Boolean = False)
        '传入关键字段，如：F1:Bom,F2:Bom2,T1:Bom1......
        Dim fldsAy() As String
        Dim i As Integer
        Dim aTable As xlTable
        Dim infoVal As String, symbol As String, transType As String, infoKeys As String, infoDates As String

        infoVal = ""
        symbol = ""
        infoKeys = ""
        infoDates = ""
        ' Groups are split on semicolons, and each must contain a colon because element (1) is
        ' read. Update only calls this with a non-empty string.
        fldsAy = Split(flds, ";") '将每个字段分成一组
        For i = 0 To UBound(fldsAy)
            ' The first part is the key into m_oTabs. The second (transType) is passed on to the
            ' show routine and to Rule_TriggerRule.
            aTable = m_oTabs.item(Split(fldsAy(i), ":")(0)) '通过组的第一个值tabId定位xlTable对象
            transType = Split(fldsAy(i), ":")(1) '通过组的第2个值确定传入的标记是否需要过滤
            If aTable.Style = CESEnum_TabStyle.eTsXLTempl Then '启用模板
                showData_1_(aTable, CallByOpenCase, transType, "", "", callForDecode, False, False)
            ElseIf withmark Then
                ' The withmark flag only changes handling for tables that are not template-style.
                ' Template tables always go through showData_1_.
                Call showData_match(aTable, CallByOpenCase, transType, True, "", "", False, False, False)
            ElseIf aTable.Style = CESEnum_TabStyle.eTsXLImport Or aTable.Style = CESEnum_TabStyle.eTsList Then
                ' For import and list styles, transType lands in showData_n_'s flds parameter, so
                ' it becomes the column list selected from the table.
                Call showData_n_(aTable, CallByOpenCase, transType)
            Else
                Call showData_match(aTable, CallByOpenCase, transType, False, "", "", False, False, False)
            End If
            ' The rule is skipped only when both callForShowAutoId and callForEncode are True.
            ' Either one alone still fires it.
            If Not callForShowAutoId Or Not callForEncode Then
                Call Rules.Rule_TriggerRule(transType, aTable, Nothing, infoVal, symbol, infoKeys, infoDates)
            End If

        Next
        ' infoVal, symbol, infoKeys and infoDates start empty and are only handed to
        ' Rule_TriggerRule in the loop. Non-empty values afterwards trigger one auto-id pass and
        ' one encoding pass covering all tables.
        If Not String.IsNullOrEmpty(infoVal) Then
            Me.MakeAutoIdOnFldChged(infoVal, symbol, False, Nothing)
        End If
        If Not String.IsNullOrEmpty(infoKeys) Then
            Me.EncodeOnFldChged(infoKeys, infoDates, False, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Loads every table of an opened case, walking m_oTabs from 1 to Count. InsRCOnOpenCase_ runs
    ''' first, before any data is placed. Non-template, non-cross styles use showData_n_, and cross
    ''' tables use showData_match.
    ''' </summary>
    Public Sub showDataOnOpenCase_(Optional CallOnOpenCase As Boolean = False, Optional callForShowAutoId As Boolean = False, Optional callForEncode As Boolean = False, Optional callForDecode As Boolean = False)   '09.06.01 added
        Dim tables As Integer = 0
        Dim infoVal As String
        Dim transType As String
        Dim infoKeys As String
        Dim infoDates As String
        Dim ExeRule As String = ""

        Dim curTable As xlTable
        Call InsRCOnOpenCase_()

        tables = m_oTabs.Count()


        infoVal = ""
        transType = ""
        infoKeys = ""
        infoDates = ""
        For i As Integer = 1 To tables
            curTable = m_oTabs.item(i)
            ' A table listed in m_hBarcodeTabs under "T" plus its tabId supplies a rule string,
            ' which is fired after that table's data is shown.
            If m_hBarcodeTabs.ContainsKey("T" & curTable.tabId) Then
                ExeRule = m_hBarcodeTabs("T" & curTable.tabId).ToString
            End If
            If curTable.Style = CESEnum_TabStyle.eTsXLTempl Then '启用模板
                showData_1_(curTable, CallOnOpenCase, "", "", "", False, False, False)
            ElseIf curTable.Style <> CESEnum_TabStyle.eTsCross Then
                showData_n_(curTable, CallOnOpenCase)
            Else
                showData_match(curTable, CallOnOpenCase, "", False, "", "", False, False, False)
            End If
            If Not String.IsNullOrEmpty(ExeRule) Then
                '20190418
                Rules.Rule_TriggerRule(ExeRule, curTable, Nothing, infoVal, transType, infoKeys, infoDates)
                ' Reset so the next table does not fire the previous table's rule.
                ExeRule = ""
            End If
        Next
        ' Only infoKeys leads to a follow-up call here. Encoding runs once after all tables.
        If Not String.IsNullOrEmpty(infoKeys) Then
            Me.EncodeOnFldChged(infoKeys, infoDates, False, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Selects the table's rows for this case (kk as parameter 0, plus mark=1 as parameter 1 when
    ''' withmark is set). Default columns are t.fldsList and default order is rn, or rn,cn for cross
    ''' tables. An explicit orderBy overrides this default.
    ''' </summary>
    Private Function showData_getRs(ByRef t As xlTable, Optional flds As String = "", Optional withmark As Boolean = False, Optional ByVal getRn As Boolean = False, Optional ByRef minCn As Integer = 0, Optional ByRef maxCn As Integer = 0, Optional orderBy As String = "") As IESRecordset
        Dim select_fields As String
        Dim rs As CLDBCommon.IESRecordset, rs2 As CLDBCommon.IESRecordset
        Dim sql As String
        Dim pars As New cESParams
        Dim orderbyField As String

        pars.SetText(0, "kk", thisBook.kk)
        If withmark Then pars.SetInt(1, "mark", 1)

        Dim fNum As Integer = t.fieldNum
        If Len(flds) = 0 Then
            select_fields = t.fldsList
        Else
            select_fields = flds
        End If

        ' With getRn, the row index (and the column index for cross tables) is put in front of the
        ' field list, so those columns come first in the recordset.
        If t.Style <> CESEnum_TabStyle.eTsCross Then '
            If getRn Then
                select_fields = "rn," & select_fields
            End If
            orderbyField = "rn"
        Else
            If getRn Then
                select_fields = "rn,cn," & select_fields
            End If
            orderbyField = "rn,cn"
        End If

        If Len(orderBy) > 0 Then orderbyField = orderBy

        rs = m_oDba.SelectTable(t.LocalName, select_fields, pars, orderbyField)

        ' Only for cross tables with getRn and at least one row: a second query fills minCn/maxCn
        ' with the column index range. Otherwise the ByRef values stay as passed.
        If getRn And t.Style = CESEnum_TabStyle.eTsCross Then
            If Not rs.eof Then
                sql = "select min(cn) as c1,max(cn) as c2 from " & t.LocalName & " where kk=? "
                If withmark Then sql = sql & " and mark=? "
                rs2 = m_oDba.ExecQuery(sql, pars)
                Using rs2
                    If Not rs2.eof Then
                        minCn = rs2.fields(0, 0)
                        maxCn = rs2.fields(1, 0)
                    End If
                End Using
            End If
        End If

        Return rs
    End Function
    ''' <summary>
    ''' Writes a list or import table's records into the sheet grid, one record per row for list
    ''' style and per column otherwise, starting at startRn. On return, recordNum holds the record
    ''' count and startRn has moved past the written records, so a later call can append.
    ''' </summary>
    Friend Sub showData_n_(t As xlTable, Optional ByVal CallOnOpenCase As Boolean = False, Optional flds As String = "", Optional ByVal formulaFlds As String = "", Optional ByRef startRn As Integer = 1, Optional ByVal lockFlds As String = "", Optional ByRef recordNum As Integer = 0, Optional orderBy As String = "", Optional delBlankRows As Boolean = False, Optional isNullLock As Boolean = False, Optional isUnLock As Boolean = False)
        Dim vArr As Array
        Dim isNeedMergeRng As Boolean
        Dim fNum, ri, ci, idx As Integer

        Dim curField As xlField

        Dim rs As CLDBCommon.IESRecordset
        Dim x1, x2, y1, y2 As Integer
        Dim rng As xlRng
        Dim fld As String
        Dim ss() As String
        Dim fp As ArrayList
        Dim oP As ArrayList
        Dim needLock, needNullLock, isBaseTypeSN, isMergeTabId As Boolean
        Dim destroyRngY1, destroyRngX1, destroyCN As Integer
        Dim baseType As CESEnum_BaseType

        Dim myRowIdx, myColIdx, myNeedAddRows, dependFldId As Integer
        Dim fp2 As Hashtable
        Dim mergeDependField, mergeCurField As xlField
        Dim destroySrcTarget As xlRng
        Dim mergeCurRng As xlRng

        Dim lastY1 As Integer, lastY2 As Integer, myDelRows As Integer
        Dim tabElement As XmlElement
        Dim val As String
        Dim colNamei As String
        Dim aMinCn As Integer = 0, aMaxCn As Integer = 0
        ' getRn is not passed, so neither rn nor cn is added to the selected columns and
        ' aMinCn/aMaxCn stay 0.
        rs = showData_getRs(t, flds, False, , aMinCn, aMaxCn, orderBy)
        Using rs
            ' With no records the method returns at once, leaving startRn and recordNum as the
            ' caller passed them.
            If rs.eof Then Exit Sub

            recordNum = rs.rowCount
            fNum = rs.fieldCount
            Dim nTabStyle As CESEnum_TabStyle
            nTabStyle = t.Style

            ' MaxRn tracks the last record index written. For example, startRn=1 with 5 records
            ' makes it at least 5.
            If t.MaxRn < startRn + recordNum - 1 Then t.MaxRn = startRn + recordNum - 1

            ' Merged field ranges are split before writing so each cell can receive its own value.
            ' They are merged again after the loop.
            If thisBook.Visible Then
                '合并单元格解除，用于设置数据
                For ci = 0 To fNum - 1
                    colNamei = rs.fieldName(ci)
                    curField = t.item(colNamei)
                    If curField Is Nothing Then Continue For

                    If curField.isMerge Then
                        destroySrcTarget = curField.rng
                        xl_UnMerge(destroySrcTarget, nTabStyle)
                        isNeedMergeRng = True
                    End If
                Next
            End If

            ' Records beyond the table's current capacity. With startRn=1, 5 records and RecNum=3
            ' this is 2, so the form grows by two rows (list style) or two columns (other styles).
            myNeedAddRows = startRn + recordNum - 1 - t.RecNum
            If myNeedAddRows > 0 Then '需要扩展
                myDelRows = IIf(nTabStyle = CESEnum_TabStyle.eTsList, t.rng.r2, t.rng.c2)
                ' When writing starts inside an existing table of more than two records, the
                ' position passed to expandForm moves one back from the range end.
                If startRn < t.RecNum And t.RecNum > 2 Then myDelRows -= 1
                tabElement = moTsNode.SelectSingleNode("t[@i='" & t.tabId & "']")


                Me.expandForm(IIf(nTabStyle = CESEnum_TabStyle.eTsList, "r", "c"), myNeedAddRows, myDelRows, tabElement, True, False)
            ElseIf delBlankRows And myNeedAddRows < 0 Then
                ' Removes surplus blank rows or columns at the end of the first field's range.
                ' With an end of 10 and myNeedAddRows=-3, three are deleted starting at 8.
                Me.delRC(IIf(nTabStyle = CESEnum_TabStyle.eTsList, "r", "c"), myNeedAddRows * -1, IIf(t.Style = CESEnum_TabStyle.eTsList, t.item(1).rng.r2, t.item(1).rng.c2) + myNeedAddRows + 1, t.item(1), 0, 0, 0, True)
            End If

            ' GetRows returns a field-by-record array, hence the vArr(ci, ri) indexing below.
            vArr = rs.GetRows
            'ci不是按列的顺序，而是按字段的顺序
            'ri按行
            needLock = False
            idx = t.SheetId - 1
            fp = moArrV(idx)
            For ci = 0 To fNum - 1
                colNamei = rs.fieldName(ci)
                curField = t.item(colNamei)
                If curField Is Nothing Then Continue For

                baseType = curField.BaseType

                ' A field is locked when it appears in the comma-separated lockFlds. needNullLock
                ' is computed before the buyer override below, so it reflects lockFlds alone.
                If Len(lockFlds) > 0 Then
                    needLock = f_itemExists(colNamei, lockFlds, ",")
                Else
                    needLock = False
                End If
                needNullLock = isUnLock AndAlso Not needLock

                If curField.LocType <> 0 And thisConn.loginType = CESEnum_LoginType.eLtBuyer Then
                    needLock = True
                End If

                ' The range is recomputed for recordNum records from startRn. getRngInfo then
                ' yields the start row destroyRngY1, the column x1, the end row y1 and the end
                ' column x2.
                rng = GetXlRngOnFld_(curField, nTabStyle, recordNum, startRn, 0, 1)
                ri = -1
                rng.getRngInfo(destroyRngY1, x1, y1, x2, -1)

                ' List tables walk rows down one column, and other styles walk columns along one
                ' row. Row indexes address moArrV directly, where index 0 is the header row built
                ' by Clear.
                If t.Style = CESEnum_TabStyle.eTsList Then
                    For myRowIdx = destroyRngY1 To y1
                        oP = fp(myRowIdx) 'ri先变化
                        ri = ri + 1
                        val = vArr(ci, ri)
                        fp2 = oP(x1)
                        ' Cells carrying mr or mc are skipped. ri is already advanced, so each
                        ' later cell still takes its own record's value.
                        If fp2.ContainsKey("mr") OrElse fp2.ContainsKey("mc") Then
                            Continue For
                        End If
                        Call ProcOneCell_(fp2, val, curField, CallOnOpenCase, idx, myRowIdx, x1, needLock, False, "", 0, False, False, False, False, True, needNullLock)
                    Next
                Else
                    myRowIdx = destroyRngY1
                    oP = fp(myRowIdx)
                    For myColIdx = x1 To x2
                        ri = ri + 1
                        val = vArr(ci, ri)
                        fp2 = oP(myColIdx)
                        If fp2.ContainsKey("mr") OrElse fp2.ContainsKey("mc") Then
                            Continue For
                        End If
                        Call ProcOneCell_(fp2, val, curField, CallOnOpenCase, idx, myRowIdx, myColIdx, needLock, False, "", 0, False, False, False, False, True, needNullLock)
                    Next
                End If
            Next

            ss = t.fldsList.Split(",")

            ' Re-merging uses the merge-dependent field's range over the same records when
            ' mergeDependFld names an existing field. Every field whose mergeDependFld points at
            ' the current field is unmerged and merged again against it.
            If thisBook.Visible Then
                '合并单元格处理后，单元格内容设置回去
                For ci = 0 To fNum - 1
                    mergeCurRng = Nothing : mergeDependField = Nothing : isMergeTabId = False : mergeCurField = Nothing
                    colNamei = rs.fieldName(ci)
                    curField = t.item(colNamei)
                    If curField Is Nothing Then Continue For

                    If curField.isMerge Then
                        dependFldId = curField.mergeDependFld
                        If dependFldId <> 0 Then
                            mergeDependField = t.item("F" & dependFldId)
                        End If
                        If Not (mergeDependField Is Nothing) Then
                            isMergeTabId = True
                            mergeCurRng = GetXlRngOnFld_(mergeDependField, t.Style, recordNum, startRn, 0, 1)
                        End If
                        destroySrcTarget = curField.rng
                        xl_setMerge(destroySrcTarget, nTabStyle, isMergeTabId, mergeCurRng)
                    End If


                    For Each fld In ss
                        mergeCurField = t.item(fld)

                        If mergeCurField.mergeDependFld = curField.fldId Then
                            '需要重新设置
                            Call xl_UnMerge(mergeCurField.rng, nTabStyle) '先解除合并
                            Call xl_setMerge(mergeCurField.rng, nTabStyle, True, curField.rng)
                        End If
                    Next
                Next
            End If

        End Using


        ' Advancing the ByRef start lets successive calls stack record blocks one after another.
        startRn = startRn + recordNum

    End Sub
#End Region

End Class
End Namespace
