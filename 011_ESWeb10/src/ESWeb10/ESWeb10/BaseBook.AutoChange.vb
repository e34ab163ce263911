' Marks cells for automatic refresh and prepares cell data for print and XML output. Cell data is
' held in per-sheet arrays of rows of Hashtable specs (moArrV/ArrV), indexed by sheet, row and
' column. GetAutoPostbackCells clears mhAutoPostbackCells and refills it from formula parameters,
' rule fields, chart sources, format conditions and table fields with auto-id or encode triggers.
' Each cell is keyed by joinId and holds a bitmask merged in pushInHashTable. setTdAtt_AutoChg
' then copies each mask into the matching cell spec as its "auto" entry, so collection must run
' first, as case_getAutoPostbackCells does. Other routines prune sheets from print XML, copy
' values into XML attributes, check data types while reading values, and lock formula cells.
Imports System.Xml
Imports System.io
Imports ESCal.Fun_Extra
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports NPOI.HSSF.UserModel
Imports NPOI.HSSF.Extractor
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.SS.Formula
Imports NPOI.HSSF.Record
Imports NPOI.Util
Imports System.Collections.Generic
Imports ESCal.Npoi_Extra
Imports ESCal
Imports Spire.Xls
Imports SaveOptions = Spire.Xls.SaveOptions
Imports WebCellSelection = Spire.Xls.CellRange

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook


    ''' <summary>
    ''' 用于打印时给Shape附加属性
    ''' </summary>
    Private Sub SetShapeInfoForPrint(vNode As XmlElement, sh As Int32, r As Int64, c As Int64)
        ' Cells whose "s" edit style is below editStyle.cantEdit get no print attributes; only
        ' cells at or above that level are described on the node.
        Dim sd As Hashtable = ArrV(sh)(r)(c), spec As Hashtable
        If sd("s") < editStyle.cantEdit Then Exit Sub

        With vNode
            .SetAttribute("src", sd("src"))
            ' The sheet index is written 1-based while r and c are written as given.
            .SetAttribute("sh", sh + 1)
            .SetAttribute("r1", r)
            .SetAttribute("c1", c)
            ' End row and column are inclusive: a cell at r = 4 with rowSpan 3 gets r2 = 6, and
            ' without a span r2 equals r1 and c2 equals c1.
            If Not sd.ContainsKey("rowSpan") Then
                .SetAttribute("r2", r)
            Else
                .SetAttribute("r2", r + sd("rowSpan") - 1)
            End If
            If Not sd.ContainsKey("colSpan") Then
                .SetAttribute("c2", c)
            Else
                .SetAttribute("c2", c + sd("colSpan") - 1)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Reads one cell as text and, when needChkDataType is set, records a type error for a
    ''' non-blank value that does not fit bt. hasError, errSheetno and errSpec accumulate across
    ''' calls: errSheetno keeps the sheet of the first error only, and errSpec grows by one
    ''' Hashtable with keys t, r, c and err for each failing cell.
    ''' </summary>
    Private Function getValForXml(arrV As ArrayList, sheetNo As Int32,
                                  r As Int32, c As Int32,
                                  ByRef hasError As Boolean,
                                  ByRef errSheetno As Int32, ByRef errSpec As ArrayList,
                                  Optional needChkDataType As Boolean = False,
                                  Optional bt As Int32 = 0, Optional ByRef txt As String = "") As String

        Dim val As String = "", s As String
        Dim oV0 = arrV(sheetNo)(r)
        Dim vObj As Object
        Dim spec As Hashtable
        ' txt is passed through to getValFmArrv; a Nothing result leaves val as an empty string.
        vObj = getValFmArrv(oV0, arrV(sheetNo), r, c, txt)
        If vObj IsNot Nothing Then val = vObj.ToString

        ' For bt = 1, numeric values strictly between 0 and 1 are re-rendered from their Double
        ' value through Format with an empty format string.
        If bt = 1 AndAlso IsNumeric(val) AndAlso (val > 0 And val < 1) Then
            val = Format(CDbl(val), "")
        End If

        If needChkDataType Then
            s = ""
            If val.Trim <> "" Then
                ' Only bt 1 (checked with IsNumeric) and bt 3 (checked with IsDate) are tested;
                ' "#" marks a non-numeric value, "d" a non-date value, and any other bt records
                ' nothing.
                Select Case bt
                    Case 1
                        If Not IsNumeric(val) Then s = "#"
                    Case 3
                        If Not IsDate(val) Then s = "d"
                End Select
                If s <> "" Then
                    If Not hasError Then hasError = True : errSheetno = sheetNo
                    spec = New Hashtable
                    spec.Add("t", sheetNo) : spec.Add("r", r) : spec.Add("c", c) : spec.Add("err", s)
                    errSpec.Add(spec)
                End If

            End If
        End If
        Return val
    End Function
    ''' <summary>
    ''' Removes every sheet other than sh from the template XML, plus every sheet marked hide=1,
    ''' along with their table nodes in ts and the matching t nodes under DNode. When sh is -1 or
    ''' lower, only hidden sheets are removed.
    ''' </summary>
    Private Sub print_cutSheet(ByRef tpRoot As XmlElement, ByRef DNode As XmlElement, sh As Int32)
        Dim ns As XmlNodeList, node As XmlElement, childNode As XmlElement
        Dim sNos As String = "", ss As String

        If sh > -1 Then
            ns = tpRoot.SelectNodes("WebContent/bk/sh[@i!=" & sh & "]")
            If ns.Count > 0 Then
                For Each node In ns
                    f_appItemToList(node.GetAttribute("i"), sNos, ",", True)
                Next
            End If
        End If

        ns = tpRoot.SelectNodes("WebContent/bk/sh[@hide=1]")
        If ns.Count > 0 Then
            For Each node In ns
                f_appItemToList(node.GetAttribute("i"), sNos, ",", True)
            Next
        End If

        If sNos <> "" Then
            ' Both the list and each id are wrapped in commas so only whole ids match: with sNos
            ' "2,12", ',2,12,' contains ',2,' and ',12,' but not ',1,'.
            ss = "[contains('," & sNos & ",',concat(',',@sh,','))]"
            ns = tpRoot.SelectNodes("ts/t" & ss)
            For Each node In ns
                node.ParentNode.RemoveChild(node)
                ' A table removed from ts also loses its counterpart with the same i under DNode,
                ' when one exists.
                childNode = DNode.SelectSingleNode("t[@i=" & node.GetAttribute("i") & "]")
                If childNode IsNot Nothing Then childNode.ParentNode.RemoveChild(childNode)
            Next

            ' The same comma-matching test is applied to @i to drop the sheet's bk/sh node and its
            ' cs/cssh cell list.
            ss = "[contains('," & sNos & ",',concat(',',@i,','))]"
            ns = tpRoot.SelectNodes("WebContent/bk/sh" & ss)
            For Each node In ns
                node.ParentNode.RemoveChild(node)
            Next

            ns = tpRoot.SelectNodes("WebContent/cs/cssh" & ss)
            For Each node In ns
                node.ParentNode.RemoveChild(node)
            Next
        End If

    End Sub
    '更新非字段相关的单元格的txt、V属性
    Private Sub makeRcXml_getCellNotInFld(arrV As ArrayList, sh As Int32)
        ' Picks cells flagged fs=1 that have no inf attribute or inf=0; the parent cssh node's i
        ' is 1-based, hence the minus one.
        Dim ns = moCsRoot.SelectNodes("cssh/c[(not(@inf) or @inf=0) and @fs=1 ]")
        Dim tShtNo As Int32, r As Int32, c As Int32, node As XmlElement, s As String

        For Each node In ns
            tShtNo = node.ParentNode.Attributes.GetNamedItem("i").InnerText - 1
            r = node.GetAttribute("r1") : c = node.GetAttribute("c1")
            s = arrV(tShtNo)(r)(c).item("v")
            ' The stored v is written to both v and txt unchanged, so no display formatting is
            ' applied here.
            node.SetAttribute("v", s) : node.SetAttribute("txt", s)
        Next
    End Sub
    ''' <summary>
    ''' Runs the calculator's format-condition evaluation once per child of moFcsAllRoot, passing no
    ''' extra node and zero row and column.
    ''' </summary>
    Private Sub calFormatConditions_All()
        If moFcsAllRoot Is Nothing Then Exit Sub
        If moFcsAllRoot.ChildNodes.Count = 0 Then Exit Sub

        Dim sufCts As New ArrayList
        For Each subT As XmlElement In moFcsAllRoot
            moCalculator.calFormatConditions(subT, Nothing, 0, 0)
        Next

    End Sub

    '装入定时需要刷新的单元信息
    Private Sub case_getAutoPostbackCells()
        GetAutoPostbackCells()
        ' Auto entries are written only when collection found at least one cell.
        If mhAutoPostbackCells.Count > 0 Then setTdAtt_AutoChg()
    End Sub

    ''' <summary>
    ''' Rebuilds the map from scratch. Because each source ORs its flag into existing keys, a cell
    ''' referenced by several sources ends up with the combined mask; for example, 32 from an
    ''' auto-id field and 64 from an encode field give 96.
    ''' </summary>
    Public Sub GetAutoPostbackCells()
        mhAutoPostbackCells.Clear()


        getAutoChgByFormulors() 'grid, Formulors.
        getAutoChgByRule()
        getAutoChgByChart()
        getAutoChgByFmtCondition() '条件格式中，包含rng的，计算过程中记下的rng。

        GetAutoChgByAutoIdBind()

        GetAutoChgByEncode()

    End Sub

    Private Sub setTdAtt_AutoChg()
        If mhAutoPostbackCells.Count = 0 Then Exit Sub

        Dim r As Int32, c As Int32, objKey As Object, sd As Hashtable, sSheet As Int32
        Dim oEvent As Object
        Dim iterator As IEnumerator = mhAutoPostbackCells.GetEnumerator

        While iterator.MoveNext
            objKey = iterator.Current
            ' parseId decodes the key into a 1-based sheet number, row and column, and the sheet
            ' is shifted to the 0-based index used by moArrV.
            parseId(objKey.key, sSheet, r, c)
            sSheet -= 1
            ' Any failure, such as an index out of range or a missing cell spec, is swallowed so
            ' the remaining keys are still applied.
            Try
                sd = moArrV(sSheet)(r)(c)
                If sd.ContainsKey("auto") Then
                    ' An existing auto value is overwritten with the collected mask, not merged
                    ' with it.
                    sd.Item("auto") = objKey.value
                Else
                    sd.Add("auto", objKey.value)
                End If
            Catch
            End Try
        End While

    End Sub

    '获取所有存在于公式中的单元格，用于设置打开书簿时定时强制刷新所有与公式计算值相关联的单元格（单元格属性auto）
    Private Sub getAutoChgByFormulors()
        ' Marks every cell read by a formula parameter (pc), so that a change in any of them
        ' triggers a refresh.
        If moFsRoot Is Nothing Then Exit Sub
        If moFsRoot.ChildNodes.Count = 0 Then Exit Sub

        Dim ns = moFsRoot.SelectNodes("fm/rcs/rc/pc")
        Dim pa As XmlElement, rc As XmlElement, pc As XmlElement
        Dim sr1 As Int32, sr2 As Int32, sc1 As Int32, sc2 As Int32
        Dim sh As String
        Dim r As Int32, c As Int32

        Dim prCol, prRow As Int32, i, j As Int32, fmRow2, fmCol2 As Int32
        For Each pc In ns
            rc = CType(pc.ParentNode, XmlElement)
            ' A formula range covering more than one cell (r2 > r1 or c2 > c1, with a missing
            ' bound compared as 0) can read a different parameter range at each position, so the
            ' range is computed for each formula cell.
            If CLng(IIf(rc.HasAttribute("r2"), rc.GetAttribute("r2"), 0)) > CLng(rc.GetAttribute("r1")) _
                Or CLng(IIf(rc.HasAttribute("c2"), rc.GetAttribute("c2"), 0)) > CLng(rc.GetAttribute("c1")) Then
                '计算参数在工作表中的情形
                pa = rc.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" & pc.GetAttribute("i") & "']")
                With rc
                    sr1 = .GetAttribute("r1") : sc1 = .GetAttribute("c1")
                    sr2 = IIf(.HasAttribute("r2"), .GetAttribute("r2"), sr1)
                    sc2 = IIf(.HasAttribute("c2"), .GetAttribute("c2"), sc1) : sh = pc.GetAttribute("sh")
                    For r = sr1 To sr2
                        For c = sc1 To sc2
                            ' getParamsRng fills prRow, prCol, fmCol2 and fmRow2 for the formula
                            ' cell at r, c; the loops below use fmCol2 as the last row and fmRow2
                            ' as the last column.
                            moCalculator.getParamsRng(rc, pc, r, c, prRow, prCol, fmCol2, fmRow2, False, False)
                            For i = prRow To fmCol2
                                For j = prCol To fmRow2
                                    ' The sheet comes from the parameter's own sh attribute, not
                                    ' from the formula range.
                                    pushInHashTable(sh, i, j, boundType.byFm)
                                Next
                            Next
                        Next
                    Next
                End With
            Else
                '参数是单元格
                With pc
                    ' For a single-cell formula, the parameter range is read directly from pc's
                    ' r1, c1, r2 and c2.
                    prRow = .GetAttribute("r1") : prCol = .GetAttribute("c1")
                    ' When r2 or c2 is missing, the bound is the start, so the loops below cover
                    ' a single row or column.
                    fmCol2 = IIf(.HasAttribute("r2"), .GetAttribute("r2"), prRow)
                    fmRow2 = IIf(.HasAttribute("c2"), .GetAttribute("c2"), prCol)
                    sh = .GetAttribute("sh")
                End With
                For i = prRow To fmCol2
                    For j = prCol To fmRow2
                        pushInHashTable(sh, i, j, boundType.byFm)
                    Next
                Next

            End If

        Next
    End Sub
    '2013/11/27
    Private Sub GetAutoChgByAutoIdBind()

        Dim hs As New Hashtable
        Dim t As xlTable, tFld As xlField, sh As String
        Dim r As Int32, c As Int32
        Dim st = Me.Tables.Count

        ' Tables and their fields are walked 1-based. Every cell of a field's rng is flagged 32
        ' under the table's SheetId when the field has a non-empty TriggerAutoId.
        For i = 1 To st
            t = Me.Tables.item(i)
            sh = t.SheetId
            For j = 1 To t.fieldNum
                tFld = t.item(j)
                With tFld
                    If Not String.IsNullOrEmpty(.TriggerAutoId) Then
                        For r = .rng.r1 To .rng.r2
                            For c = .rng.c1 To .rng.c2
                                pushInHashTable(sh, r, c, 32)
                            Next
                        Next
                    End If
                End With
            Next
        Next

    End Sub

    '2023/1/11
    Private Sub GetAutoChgByEncode()


        Dim hs As New Hashtable
        Dim t As xlTable, tFld As xlField, sh As String
        Dim r As Int32, c As Int32
        Dim st = Me.Tables.Count

        ' This is the same walk as the auto-id pass, but fields with a non-empty TriggerEncode
        ' flag their cells with 64, a separate bit, so both flags can coexist on one cell.
        For i = 1 To st
            t = Me.Tables.item(i)
            sh = t.SheetId
            For j = 1 To t.fieldNum
                tFld = t.item(j)
                With tFld
                    If Not String.IsNullOrEmpty(.TriggerEncode) Then
                        For r = .rng.r1 To .rng.r2
                            For c = .rng.c1 To .rng.c2
                                pushInHashTable(sh, r, c, 64)
                            Next
                        Next
                    End If
                End With
            Next
        Next

    End Sub


    '重要，加密被取消，因为解密时可能由于内容超过数据库长度限制（因为中文解密每一个汉字长度1.xxx倍），导致决定失败，从而影响取回数据。
    Private Sub case_LockFormula()
        ' Sets the edit style of cells inside each formula range to editStyle.cantEdit when the
        ' current style is above that level or absent.
        If moFsRoot.ChildNodes.Count = 0 Then Exit Sub

        Dim ns = moFsRoot.SelectNodes("fm/rcs/rc")
        Dim spec = ns.Count, rc As XmlElement
        Dim bCanNotEdit As Boolean = False
        Dim t, r1, r2, c1, c2, tEditMode As Int32, btp As String, spec2 As Hashtable
        For Each rc In ns
            ' The range's sh attribute is 1-based; a missing r2 or c2 makes the range a single row
            ' or column.
            t = rc.GetAttribute("sh") - 1
            r1 = rc.GetAttribute("r1") : c1 = rc.GetAttribute("c1")

            If rc.Attributes.GetNamedItem("r2") IsNot Nothing Then
                r2 = rc.GetAttribute("r2")
            Else
                r2 = r1
            End If

            If rc.Attributes.GetNamedItem("c2") IsNot Nothing Then
                c2 = rc.GetAttribute("c2")
            Else
                c2 = c1
            End If
            For j = r1 To r2
                For k = c1 To c2
                    bCanNotEdit = False
                    ' Hashtable.Contains tests keys. A cell with no "s" entry is locked as well,
                    ' and one whose s is at or below cantEdit keeps its value.
                    If moArrV(t)(j)(k).Contains("s") Then
                        If moArrV(t)(j)(k).item("s") > editStyle.cantEdit Then bCanNotEdit = True
                    Else
                        bCanNotEdit = True
                    End If

                    If bCanNotEdit Then
                        spec2 = moArrV(t)(j)(k)
                        ' appendProp puts the cantEdit style into spec2, and the spec is stored
                        ' back into the same cell.
                        appendProp(spec2, "s", editStyle.cantEdit)
                        moArrV(t)(j)(k) = spec2
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Adds or merges one cell flag into mhAutoPostbackCells under the joinId key. A new key stores
    ''' boundType as given. For an existing key, a value of 1 is ignored and any other value is ORed
    ''' in, so with an existing 2 a later 1 leaves 2, while a later 64 gives 66.
    ''' </summary>
    Private Sub pushInHashTable(sSheet As String, r As Int32, c As Int32,
                        Optional ByVal boundType As Int32 = 1)
        Dim lKey As String = joinId(sSheet, r, c), l As Int32 = 0
        If mhAutoPostbackCells.ContainsKey(lKey) Then
            If boundType = 1 Then Exit Sub
            l = mhAutoPostbackCells.Item(lKey) Or boundType
            mhAutoPostbackCells.Item(lKey) = l
        Else
            mhAutoPostbackCells.Add(lKey, boundType)
        End If
    End Sub
    ''' <summary>
    ''' Marks the cells of every table field with a non-empty rules attribute; the parent table's s
    ''' attribute decides how far the field extends.
    ''' </summary>
    Private Sub getAutoChgByRule()
        Dim ns = moTsNode.SelectNodes("t/f[@rules!='']")
        Dim j, k, l, tmp As Int32, sc As String, f As XmlElement, s As String
        Dim r1, c1, c2, fc, r2, fr As Int32
        For Each f In ns
            l = f.GetAttribute("sh")
            s = f.GetAttribute("rules")
            r1 = f.GetAttribute("r1") : c1 = f.GetAttribute("c1")
            fr = r1 : fc = c1
            ' With s = 1 or any unlisted value, only the start cell is marked. s = 2 extends down
            ' to r2 and s = 3 across to c2. s = 4 takes the direction from hm: 0 or 2 run across
            ' to c2, 1 runs down to r2, and other hm values keep a single cell.
            Select Case (CType(f.ParentNode, XmlElement).GetAttribute("s"))
                Case 1
                Case 2
                    fr = f.GetAttribute("r2")
                Case 3
                    fc = f.GetAttribute("c2")
                Case 4
                    Select Case f.GetAttribute("hm") '1, 3, 2. 3 or 1(after RotateFlip)
                        Case 0
                            fc = f.GetAttribute("c2")
                        Case 1
                            fr = f.GetAttribute("r2")
                        Case 2
                            fc = f.GetAttribute("c2")
                    End Select
            End Select

            For k = r1 To fr
                For j = c1 To fc
                    ' The sheet number l comes straight from the field's sh attribute and becomes
                    ' the sheet part of the key.
                    pushInHashTable(l, k, j, boundType.byRule)
                Next
            Next

        Next

    End Sub

    ''' <summary>
    ''' Marks cells that feed charts. Series captions with type=0 add a single cell, and any item
    ''' with type=0 at any depth adds its whole r1..r2 by c1..c2 block, both under the byChartTitle
    ''' flag.
    ''' </summary>
    Private Sub getAutoChgByChart()
        If moChartsRoot Is Nothing Then Exit Sub
        If moChartsRoot.ChildNodes.Count = 0 Then Exit Sub

        Dim ns = moChartsRoot.SelectNodes("chart/datasource/series/caption[@type=0]")
        Dim whNode As XmlElement, sSheet As String, lid2 As String, r1, c1, r2, c2 As Int32
        Dim r As Int32, c As Int32
        For Each whNode In ns
            sSheet = whNode.Attributes("sheet").Value
            r1 = whNode.GetAttribute("r1") : c1 = whNode.GetAttribute("c1")
            pushInHashTable(sSheet, r1, c1, boundType.byChartTitle)
        Next

        ns = moChartsRoot.SelectNodes(".//item[@type=0]")
        For Each whNode In ns
            sSheet = whNode.Attributes("sheet").Value
            r1 = whNode.GetAttribute("r1") : c1 = whNode.GetAttribute("c1")
            ' Unlike captions, item nodes are read without defaults for r2 and c2, so both
            ' attributes must be present.
            r2 = whNode.GetAttribute("r2") : c2 = whNode.GetAttribute("c2")

            For r = r1 To r2
                For c = c1 To c2
                    pushInHashTable(sSheet, r, c, boundType.byChartTitle)
                Next
            Next
        Next

    End Sub


End Class
End Namespace
