' Lays worksheet data into the per-sheet cell grids in moArrV, where each sheet holds rows, each
' row holds column cells, and each cell is a Hashtable. showData_match and dd_bindToFld_ map
' recordset rows or single field cells to absolute sheet coordinates according to the table style,
' and hand each cell to ProcOneCell_. showData_dd_ reads pending dropdown bindings and then clears
' their waiting flag, while showData_Reorder resyncs a table to the local db, redraws it in a new
' order and clears rows left over. The XML routines copy row heights, column widths, hidden rows
' and columns, values, styles and merges from sheet nodes into the cell hashtables and into
' per-sheet lists that are appended in call order.
Imports CLDBCommon
Imports ESCal3.ESCal3
Imports cc = ESCal3.ESCal3
Imports CellIdx = System.Int16
Imports System.Xml
Imports Newtonsoft.Json
Imports Spire
Imports System.Linq
Imports System.Collections.Generic

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook
   ''' <summary>
   '''  直接用事先存放的数据填充结果区，用于xl_2_localDb时的excel数据源
   ''' </summary>
   Friend Sub showData_match(ByVal t As xlTable, Optional ByVal CallOnOpenCase As Boolean = False _
      , Optional ByVal flds As String = "", Optional ByVal withmark As Boolean = False _
      , Optional ByVal formulaFlds As String = "", Optional ByVal lockFlds As String = "" _
      , Optional ByVal isCleared As Boolean = False, Optional ByVal isNullLock As Boolean = False _
      , Optional ByVal isUnLock As Boolean = False _
      )
      ' Walks every data column of the recordset and writes each row's value into the sheet cell
      ' that its position columns point to; the minRn and maxRn that showData_getRs leaves are
      ' used below as the column start and span for Anywhere tables.
      Dim minRn As Integer, maxRn As Integer, maxCn As Integer, maxFn As Integer ' 最大的非函数字段顺序号，excel中行列坐标从1开始
      Dim minCn As Integer, vRn As Integer, vCn As Integer, rnNum As Integer, cnNum As Integer
      Dim rs As CLDBCommon.IESRecordset = showData_getRs(t, flds, withmark, True, minRn, maxRn, "")
      Dim v As Array, nameOnSheet As String, pArrV As Object, cellV As Object
      Dim colN As Integer, cn As Integer, sheetId As Integer, soRn As Integer, partialMark As Integer
      Dim tBasetype As CESEnum_BaseType, fld As xlField, vrngF As xlRng
      Dim inFormulaFields As Boolean, isLock As Boolean, inSimplilizeCase As Boolean
      Dim oRows As ArrayList, cv As Hashtable
      Dim tStyle As CESEnum_TabStyle, sRows As Integer
      Using rs
         If rs.eof Then Exit Sub
         ' Field 0 holds each row's position, and Anywhere tables also use field 1 as a column
         ' offset, so data fields start at index 2 there and at 1 otherwise.
         soRn = IIf(t.Style = CESEnum_TabStyle.CresTabStyle_Anywhere, 2, 1)
         maxFn = rs.fieldCount
         ' The array is indexed (field, row), so UBound(v, 2) below is the last row index even
         ' though it is stored in maxCn.
         v = rs.GetRows(0, 0, False)
         tStyle = t.Style
         sRows = rs.rowCount
         ' The first row's position becomes the start offset, and 0 is treated as 1; rnNum spans
         ' first to last position, e.g. positions 3..7 give 5, which assumes the rows come sorted
         ' by position.
         partialMark = v(0, 0)
         If partialMark = 0 Then partialMark = 1
         rnNum = v(0, sRows - 1) - v(0, 0) + 1
         If tStyle = CESEnum_TabStyle.CresTabStyle_Anywhere Then
            minCn = minRn
            cnNum = maxRn - minRn + 1
         Else
            cnNum = 1
         End If
         ' Table sheet ids are 1-based while moArrV is 0-based.
         sheetId = t.SheetId - 1
         pArrV = moArrV(sheetId)
         maxCn = UBound(v, 2)
         For colN = soRn To maxFn - 1
            nameOnSheet = rs.fieldName(colN)
            fld = t.Item(nameOnSheet)
            If fld Is Nothing Then Continue For
            tBasetype = fld.BaseType
            inFormulaFields = inc.pubfunc.f_itemExists(nameOnSheet, formulaFlds, ",") 'inFml为关乎字段是否为算公式而填入单元格的函数字段判断
            If Len(lockFlds) > 0 Then
               isLock = inc.pubfunc.f_itemExists(nameOnSheet, lockFlds, ",") 'isLock在指明从哪些字段取值时，包括非函数字段、只用做传递的参考字段，用于锁定
            Else
               isLock = False
            End If
            ' The 0/1 result converts to Boolean, so this is True only when isUnLock is set and
            ' the field is not listed in lockFlds.
            inSimplilizeCase = If(Not isUnLock OrElse isLock, 0, 1)
            ' This range covers only this field's written block and is used only to unmerge before
            ' the cell writes and re-merge after them.
            vrngF = GetXlRngOnFld_(fld, tStyle, rnNum, partialMark, cnNum, minCn)
            If fld.isMerge AndAlso Me.thisBook.Visible Then xl_UnMerge(vrngF, tStyle)
            For cn = 0 To maxCn
               cellV = v(colN, cn)
               ' Converts the row position into absolute coordinates: a Right field with r1=5 and
               ' position 3 lands on row 7 of column c1; Bottom_NoName runs positions across
               ' columns on row r1; other styles add both the v(0) and v(1) offsets.
               Select Case tStyle
                  Case CESEnum_TabStyle.CresTabStyle_Right
                     vRn = v(0, cn) + fld.rng.r1 - 1
                     vCn = fld.rng.c1
                  Case CESEnum_TabStyle.CresTabStyle_Bottom_NoName
                     vRn = fld.rng.r1
                     vCn = v(0, cn) + fld.rng.c1 - 1
                  Case Else
                     vRn = v(0, cn) + fld.rng.r1 - 1
                     vCn = v(1, cn) + fld.rng.c1 - 1
               End Select
               ' Each row ArrayList is indexed by absolute column number, and each element is the
               ' cell Hashtable that ProcOneCell_ updates.
               oRows = pArrV(vRn)
               cv = oRows(vCn)
               ProcOneCell_(cv, cellV, fld, CallOnOpenCase, sheetId, vRn, vCn, isLock _
                           , False, "", 0, False, False, False, False, True, inSimplilizeCase)
            Next
            If fld.isMerge AndAlso Me.thisBook.Visible Then xl_setMerge(vrngF, tStyle, False, Nothing)
         Next
      End Using
   End Sub
   ''' <summary>
   ''' Raises m_err if syncing the sheet to the local db fails, so nothing is redrawn from stale
   ''' data.
   ''' </summary>
   Friend Sub showData_Reorder(ByVal tLocalName As String, ByVal orderBy As String)
      Dim vMaxRn As Long
      Dim t As xlTable = m_oTabs.item(tLocalName)
      If Not xl_2_localDb_nx(t, "", False, Nothing, False) Then
         ' xl_2_localDb 会将公式改为实时计算函数
         Err.Raise(m_err.Number, , m_err.Description)
      End If
      If t.MaxRn = 0 Then Return
      ' ro starts at 0 and is read back after showData_n_ as the number of rows laid out in the
      ' new order.
      Dim ro As Integer = CInt(vMaxRn)
      showData_n_(t, False, "", "", 1, "", ro, orderBy, False, False, False)
      vMaxRn = ro
      ' Clears positions that held rows before but are past the new count; a Right table whose
      ' first field starts at row 4, with MaxRn 10 and 7 rows drawn, clears rows 11..13. For other
      ' styles the first field's range is left unchanged.
      If t.MaxRn > vMaxRn Then
         Dim rng As xlRng = t.item(1).rng.Clone
         If t.Style = CESEnum_TabStyle.CresTabStyle_Right Then
            rng.r1 = rng.r1 + vMaxRn
            rng.r2 = rng.r1 + t.MaxRn - vMaxRn - 1
         ElseIf t.Style = CESEnum_TabStyle.CresTabStyle_Bottom_NoName Then
            rng.c1 = rng.c1 + vMaxRn
            rng.c2 = rng.c1 + t.MaxRn - vMaxRn - 1
         End If
         Dim ff As New Dictionary(Of String, Integer)
         ' The style argument is always Right here, whatever t.Style is.
         Rule_clearFlds(ff, t, t.fldsList, Enum_RuleFillOp.clearAll, True, rng, 1, CESEnum_TabStyle.CresTabStyle_Right, False, "")
      End If
   End Sub
   ''' <summary>
   ''' Applies every binding in case_dd that is still waiting for this case's kk, and appends
   ''' "F"+rtfId to valChgedFlds for each field the bind reports as changed.
   ''' </summary>
   Friend Sub showData_dd_(Optional ByVal CallOnOpenCase As Boolean = True, Optional ByRef valChgedFlds As String = "")
      Dim pa As New cESParams, sqlStr As String, hasBind As Boolean
      Dim ddRs As CLDBCommon.IESRecordset
      pa.SetText(0, "kk", Me.thisBook.kk, False, False, Nothing)
      sqlStr = "select ddf.*,dd.canEdit "
      sqlStr += " from case_dd_rf ddf, case_dd dd "
      sqlStr += " where ddf.kk=? and ddf.kk=dd.kk and ddf.cboName=dd.cboName and dd.waiting=1 "
      ddRs = m_oDba.ExecQuery(sqlStr, pa, Nothing)
      Using ddRs
         If ddRs.eof Then Exit Sub
         Do While Not ddRs.eof
            hasBind = False
            dd_bindToFld_(ddRs.Fields("rttId"), ddRs.Fields("rtfId") _
                          , ddRs.Fields("rn", 0), ddRs.Fields("cn", 0) _
                          , ddRs.Fields("cboName") _
                          , ddRs.Fields("canEdit") <> 0, CallOnOpenCase, hasBind)
            If hasBind Then
               pubfunc.f_appItemToList("F" & ddRs.Fields("rtfId"), valChgedFlds, ",", True)
            End If
            ddRs.MoveNext()
         Loop
      End Using
      ' Resetting waiting after the loop makes each pending binding apply only once; when nothing
      ' was pending the method has already returned.
      sqlStr = "update case_dd set waiting=0 where kk=? and waiting=1"
      m_oDba.ExecSql(sqlStr, pa, Nothing, False, Nothing)
   End Sub
   ''' <summary>
   ''' Finds the target table by "T"+rttId, or falls back to a lookup by field id, and exits quietly
   ''' when the field cannot be found.
   ''' </summary>
   Private Sub dd_bindToFld_(ByVal rttId As Int32, ByVal rtfId As Int32, ByVal rn As Integer, ByVal cn As Integer _
                             , ByVal nameOnSheet As String, ByVal canEdit As Boolean _
                             , Optional ByVal CallOnOpenCase As Boolean = True, Optional ByRef valChged As Boolean = False)
      Dim t As xlTable, afld As xlField, sRow As ArrayList, spCArr As ArrayList, sCell As Hashtable
      Dim minRn As Integer, minCn As Integer, maxRn As Integer, maxCn As Integer, inSimplilizeCase As Integer
      Dim vRn As Integer, vCn As Integer, sheetId As Integer
      t = m_oTabs.item("T" & rttId)
      If t Is Nothing Then
         afld = m_oTabs.GetFld(rtfId)
         If afld Is Nothing Then Exit Sub
         t = afld.Parent
      Else
         afld = t.item("F" & rtfId)
         If afld Is Nothing Then Exit Sub
      End If
      Dim rng As xlRng
      rng = afld.rng
      ' Starts from the field's full range and then narrows it by style, using the 1-based rn and
      ' cn offsets.
      rng.getRngInfo(minRn, minCn, maxRn, maxCn, -1)
      With t
         If .Style = CESEnum_TabStyle.CresTabStyle_Top Then
            maxRn = minRn
            maxCn = minCn
         ElseIf .Style = CESEnum_TabStyle.CresTabStyle_Right Then
            maxCn = minCn
            ' rn picks one row, e.g. a field on rows 5..20 with rn=3 yields row 7 only; rn <= 0
            ' keeps every row of the field.
            If rn > 0 Then
               minRn = minRn + rn - 1
               maxRn = minRn
            End If
         ElseIf .Style = CESEnum_TabStyle.CresTabStyle_Bottom_NoName Then
            maxRn = minRn
            If rn > 0 Then
               minCn = minCn + rn - 1
               maxCn = minCn
            End If
         Else
            If rn > 0 Then
               minRn = minRn + rn - 1
               maxRn = minRn
            End If
            If cn > 0 Then
               minCn = minCn + cn - 1
               maxCn = minCn
            End If
         End If
      End With

      sheetId = afld.sheetId - 1
      sRow = moArrV(sheetId)
      ' A non-editable dropdown puts the cell into the simplified case, and canEdit is also passed
      ' on as 1/0.
      inSimplilizeCase = IIf(canEdit, 0, 1)

      For vRn = minRn To maxRn
         'spCArr  数组的第一个元素(即第0个元素)为计算处理时使用
         spCArr = sRow(vRn)
         For vCn = minCn To maxCn
            sCell = spCArr(vCn)
            ' The cell is reprocessed with its own current "v" value, with the dropdown name
            ' supplied as nameOnSheet.
            ProcOneCell_(sCell, sCell("v"), afld, CallOnOpenCase, sheetId, vRn, vCn, False, True, nameOnSheet, IIf(canEdit, 1, 0), False, False, valChged, False, False, False)
         Next
      Next

   End Sub
   ''' <summary>
   ''' Deletes this case's rows flagged mark=1 from the table's local storage, whose name is taken
   ''' from LocalName.
   ''' </summary>
   Friend Sub Rule_delMarkedInLocalDB(ByRef t As xlTable)
      Dim pa As New cESParams
      pa.SetText(0, "kk", Me.thisBook.kk, False, False, Nothing)
      Dim sqlStr As String = "delete from " & t.LocalName & " where kk=? and mark=1 "
      m_oDba.ExecSql(sqlStr, pa, Nothing, False, Nothing)
   End Sub
   ''' <summary>
   ''' Builds the block that a field occupies for RnNum positions starting at startRn, e.g. a Right
   ''' field at row 5 with startRn 3 and RnNum 4 covers rows 7..10.
   ''' </summary>
   Private Function GetXlRngOnFld_(ByRef f As xlField, ByVal style As CESEnum_TabStyle, Optional ByVal RnNum As Integer = 0 _
                                   , Optional ByVal startRn As Integer = 1, Optional ByVal CnNum As Integer = 0 _
                                   , Optional ByVal startCn As Integer = 1) As xlRng
      Dim c1 As Integer, c2 As Integer, r1 As Integer, r2 As Integer
      Dim rng As New xlRng
      ' For Bottom_NoName, startRn and RnNum move along columns, and the rows stay those of the
      ' field.
      If style = CESEnum_TabStyle.CresTabStyle_Right Then
         r1 = f.rng.r1 + startRn - 1
         r2 = r1 + RnNum - 1
         c1 = f.rng.c1
         c2 = f.rng.c2
      ElseIf style = CESEnum_TabStyle.CresTabStyle_Bottom_NoName Then
         c1 = f.rng.c1 + startRn - 1
         c2 = c1 + RnNum - 1
         r1 = f.rng.r1
         r2 = f.rng.r2
      Else
         r1 = f.rng.r1 + startRn - 1
         r2 = r1 + RnNum - 1
         c1 = f.rng.c1 + startCn - 1
         c2 = c1 + CnNum - 1
      End If
      rng.setRng(r1, c1, r2, c2, f.sheetId)
      GetXlRngOnFld_ = rng
   End Function
   ''' <summary>
   ''' Marks cells in zero-height rows and zero-width columns with "s" = -4, and stores column
   ''' widths only on the cells of row 0.
   ''' </summary>
   Private Sub setRowsHeight(ByVal sNode As XmlElement)
      Dim c1 As Integer, c2 As Integer, sheetIdx As Integer, n As Integer, j As Integer
      Dim cell As Hashtable
      Dim nodes As XmlNodeList
      Dim node As XmlElement, subNode As XmlElement
      Dim stdNode As XmlElement = sNode.GetElementsByTagName("standard").Item(0)
      ' The sheet's "i" attribute is 1-based, and the r1/r2/c1/c2 values are used directly as grid
      ' indices with no offset.
      sheetIdx = CInt(sNode.GetAttribute("i") - 1)
      node = sNode.SelectSingleNode("att/rows/rowheight[@height='0']")
      Dim r1 As Integer, r2 As Integer
      If node IsNot Nothing Then
         For Each subNode In node.ChildNodes
            r1 = CInt(subNode.GetAttribute("r1"))
            r2 = CInt(subNode.GetAttribute("r2"))
            ' Hidden rows are marked across every column that the sheet info reports.
            For j = 0 To moSheetInfo(sheetIdx).item("cols") - 1
               For n = r1 To r2
                  cell = moArrV(sheetIdx)(n)(j)
                  PubWeb.appendProp(cell, "s", -4)
               Next
            Next
         Next
      End If
      node = sNode.SelectSingleNode("att/cols/colwidth[@width='0']")
      If node IsNot Nothing Then
         For Each subNode In node.ChildNodes
            c1 = CInt(subNode.GetAttribute("c1"))
            c2 = CInt(subNode.GetAttribute("c2"))
            ' Hidden columns are marked on every row, but their "0pt" width goes only on row 0,
            ' which carries widths for the whole column.
            For j = 0 To moSheetInfo(sheetIdx).item("rows") - 1
               For n = c1 To c2
                  cell = moArrV(sheetIdx)(j)(n)
                  If j = 0 Then
                     PubWeb.appendProp(cell, "width", "0pt")
                  End If
                  PubWeb.appendProp(cell, "s", -4)
               Next
            Next
         Next
      End If
      nodes = sNode.SelectNodes("att/cols/colwidth[@width>0]")
      For Each node In nodes
         For Each subNode In node.ChildNodes
            c1 = CInt(subNode.GetAttribute("c1"))
            c2 = CInt(subNode.GetAttribute("c2"))
            For n = c1 To c2
               cell = moArrV(sheetIdx)(0)(n)
               ' Adding 0 makes the width a number before it is joined, so a width of 12.5 is
               ' stored as "12.5pt".
               PubWeb.appendProp(cell, "width", CDbl(node.GetAttribute("width")) + 0 & "pt")
            Next
         Next
      Next
   End Sub
   ''' <summary>
   ''' Appends one entry per call to each of the three row lists, so it must run once per sheet in
   ''' sheet order for the list index to match the sheet index.
   ''' </summary>
   Private Sub GetRowsHeightInfo(ByVal sNode As XmlElement)
      Dim rn As Integer
      Dim nodes As XmlNodeList
      Dim node As XmlElement, subNode As XmlElement
      Dim hiddenRows As Dictionary(Of Integer, Integer)
      Dim notStdRows As New Dictionary(Of Integer, Integer)
      hiddenRows = New Dictionary(Of Integer, Integer)
      m_oRowsNotstd.Add(notStdRows)
      m_oRowsHidden.Add(hiddenRows)
      Dim stdNode As XmlElement = sNode.GetElementsByTagName("standard").Item(0)
      ' The standard row height is converted from points to pixels.
      m_oRowsStd.Add(PubWeb.Pt2Px(CSng(stdNode.GetAttribute("height"))))
      node = sNode.SelectSingleNode("att/rows/rowheight[@height='0']")
      Dim r1 As Integer, r2 As Integer
      If node IsNot Nothing Then
         For Each subNode In node.ChildNodes
            r1 = CInt(subNode.GetAttribute("r1"))
            r2 = CInt(subNode.GetAttribute("r2"))
            For rn = r1 To r2
               hiddenRows.Add(rn, 0)
            Next
         Next
      End If
      nodes = sNode.SelectNodes("att/rows/rowheight[@height>0]")
      For Each node In nodes
         For Each subNode In node.ChildNodes
            r1 = CInt(subNode.GetAttribute("r1"))
            r2 = CInt(subNode.GetAttribute("r2"))
            For rn = r1 To r2
               ' When ranges overlap, the height from the later node replaces the earlier one,
               ' whereas duplicate hidden rows above would make Dictionary.Add throw.
               If notStdRows.ContainsKey(rn) Then
                  notStdRows(rn) = PubWeb.Pt2Px(CDbl(node.GetAttribute("height")))
               Else
                  notStdRows.Add(rn, PubWeb.Pt2Px(CDbl(node.GetAttribute("height"))))
               End If
            Next
         Next
      Next
   End Sub
   ''' <summary>
   ''' Records zero-width columns for one sheet, appending in call order just as GetRowsHeightInfo
   ''' does.
   ''' </summary>
   Private Sub GetColsWidthInfo(ByVal sNode As XmlElement)
      Dim c1 As Integer, c2 As Integer, cn As Integer
      Dim hiddenCols As New Dictionary(Of Integer, Integer)
      m_oColsHidden.Add(hiddenCols)
      Dim node As XmlElement = sNode.SelectSingleNode("att/cols/colwidth[@width='0']")
      Dim subNode As XmlElement
      If node IsNot Nothing Then
         For Each subNode In node.ChildNodes
            c1 = CInt(subNode.GetAttribute("c1"))
            c2 = CInt(subNode.GetAttribute("c2"))
            For cn = c1 To c2
               hiddenCols.Add(cn, 0)
            Next
         Next
      End If
   End Sub
   ''' <summary>
   ''' Copies the per-cell value, display text, css and merge span from moCsRoot into the grid, and
   ''' does nothing when no cell root is loaded.
   ''' </summary>
   Private Sub ProcCellInCs_()
      Dim c1 As Integer, c2 As Integer
      Dim cell As Hashtable
      Dim cellNode As XmlElement
      Dim csRoot As XmlElement = moCsRoot
      If csRoot Is Nothing Then Return
      Dim sheetNode As XmlElement, valNode As XmlElement
      Dim r1 As Integer, r2 As Integer
      Dim css As String
      Dim sheetIdx As Integer
      Dim txt As String, vStr As String
      For Each sheetNode In csRoot.ChildNodes
         sheetIdx = CInt(sheetNode.GetAttribute("i") - 1)
         For Each cellNode In sheetNode.ChildNodes
            vStr = ""
            r1 = CInt(cellNode.GetAttribute("r1"))
            c1 = CInt(cellNode.GetAttribute("c1"))
            cell = moArrV(sheetIdx)(r1)(c1)
            valNode = cellNode.SelectSingleNode("val")
            If valNode IsNot Nothing Then
               vStr = valNode.GetAttribute("v")
               PubWeb.appendProp(cell, "v", vStr)
               txt = valNode.InnerText
               ' Cells without inner text show their raw value.
               If txt = "" Then
                  txt = vStr
               End If
               ' The exact-type check limits zero blanking to BaseBook itself: numeric zero shows
               ' as empty text when DisplayZeros is "False", and "v" still keeps the zero.
               If TypeName(Me) = "BaseBook" AndAlso PubWeb.GetWorkBookOptions(moOptions, "view/window", "DisplayZeros") = "False" AndAlso IsNumeric(vStr) Then
                  txt = IIf(CDbl(vStr) = 0, "", txt)
               End If
               PubWeb.appendProp(cell, "txt", txt)
            End If
            css = cellNode.GetAttribute("xl")
            If css.Length > 0 Then
               PubWeb.appendProp(cell, "css", css)
            End If
            If cellNode.Attributes.GetNamedItem("r2") IsNot Nothing Then
               r2 = CInt(cellNode.GetAttribute("r2"))
            Else
               r2 = r1
            End If
            If cellNode.Attributes.GetNamedItem("c2") IsNot Nothing Then
               c2 = CInt(cellNode.GetAttribute("c2"))
            Else
               c2 = c1
            End If
            ' A cell is registered as merged only when r2 or c2 reaches past the start cell, and a
            ' missing r2 or c2 defaults to the start.
            If r2 > r1 OrElse c2 > c1 Then
               setMergeCell(sheetIdx, r1, c1, r2, c2)
            End If
         Next
      Next
   End Sub
End Class
End Namespace
