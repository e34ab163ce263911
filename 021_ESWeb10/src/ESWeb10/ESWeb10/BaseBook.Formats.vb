' Loads per-sheet row and column layout from XML and applies reference and input-position settings
' to the per-cell property hashtables held in moArrV. Each EnumRowAndColFormat or EnumColFormat
' call appends one entry to each list it fills, so a list position matches the order of the calls.
' SaveReferOut and SaveInputOut read spans from XML and pass any span wider or taller than one
' cell to MergeCellFormats. MergeCellFormats marks the anchor and covered cells and, when mhResult
' is set, reports each one through PushMerge. The cell tables in moArrV must already exist,
' because both Save methods index into them directly.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports ESCal.GlobalFun
Imports ES.ESCalEng10
Imports ESMbCore10.ESMbCore10

Namespace ESWeb10.ESWeb10
    Partial Public Class BaseBook

#Region " Private members "
        ''' <summary>
        ''' Book properties; SaveInputOut reads its IsReadOnly flag to choose the default edit style
        ''' of input cells.
        ''' </summary>
        Private sgWSKCfx6A As BookProp
#End Region

        ' Display information

#Region " Initialize "


        ''' <summary>
        ''' Builds one sheet's row layout: standard height, hidden rows, and rows with their own
        ''' height.
        ''' </summary>
        Private Sub EnumRowAndColFormat(ByVal cvRowandColFmt As XmlElement)
            Dim itrTwips As XmlNodeList
            Dim itrStype As XmlElement

            Dim b, e As Integer
            Dim oHRow, oNRow As Dictionary(Of Int32, Int32)
            oNRow = New Dictionary(Of Int32, Int32)
            oHRow = New Dictionary(Of Int32, Int32)
            ' The dictionaries are added to the lists before they are filled, so each list gains
            ' exactly one entry per call even when the XML has no hidden or non-standard rows.
            Me.m_oRowsNotstd.Add(oNRow)
            Me.m_oRowsHidden.Add(oHRow)

            ' A c:RowStd element is required; without one, Item(0) is Nothing and the next line
            ' throws.
            Dim oRH As XmlElement = CType(cvRowandColFmt.GetElementsByTagName("c:RowStd").Item(0), XmlElement)

            Me.m_oRowsStd.Add(Pt2Px(CSng(oRH.GetAttribute("t"))))

            itrStype = CType(cvRowandColFmt.SelectSingleNode("c:RowHidden"), XmlElement)
            If itrStype IsNot Nothing Then
                For Each mystyle As XmlElement In itrStype.ChildNodes
                    b = CInt(mystyle.GetAttribute("b"))
                    e = CInt(mystyle.GetAttribute("e"))
                    For k As Integer = b To e
                        ' Every row from b to e inclusive is marked hidden. A row listed in two
                        ' ranges makes Dictionary.Add throw.
                        oHRow.Add(k, 0)
                    Next
                Next
            End If

            ' Each c:RowNotstd group carries one height in its t attribute, shared by all the b..e
            ' ranges among its children.
            itrTwips = cvRowandColFmt.SelectNodes("c:RowNotstd")
            For Each itrStype In itrTwips
                For Each mystyle As XmlElement In itrStype.ChildNodes

                    b = CInt(mystyle.GetAttribute("b"))
                    e = CInt(mystyle.GetAttribute("e"))
                    For k As Integer = b To e
                        ' A row named by more than one range keeps the height from the last one
                        ' read. For example, rows 2–4 at 20 and then row 3 at 30 leaves row 3 at
                        ' Pt2Px(30).
                        If oNRow.ContainsKey(k) Then
                            oNRow(k) = Pt2Px(CSng(CDbl(itrStype.GetAttribute("t"))))
                        Else
                            oNRow.Add(k, Pt2Px(CSng(CDbl(itrStype.GetAttribute("t")))))
                        End If
                    Next
                Next
            Next

        End Sub

        ''' <summary>
        ''' Records only the hidden columns for one sheet, adding exactly one dictionary per call.
        ''' As with rows, a column listed twice throws on Add.
        ''' </summary>
        Private Sub EnumColFormat(ByVal cvColFmt As XmlElement)
            Dim k As Integer
            Dim b, e As Integer
            Dim oHCol As Dictionary(Of Int32, Int32)

            oHCol = New Dictionary(Of Int32, Int32)
            Me.m_oColsHidden.Add(oHCol)
            Dim itrNStype As XmlElement = CType(cvColFmt.SelectSingleNode("c:ColHidden"), XmlElement)
            If itrNStype IsNot Nothing Then
                For Each mystyle As XmlElement In itrNStype.ChildNodes
                    b = CInt(mystyle.GetAttribute("b"))
                    e = CInt(mystyle.GetAttribute("e"))
                    For k = b To e
                        oHCol.Add(k, 0)
                    Next
                Next
            End If

        End Sub

        ''' <summary>
        ''' Copies reference settings from moCsRoot onto cells: twips, expression, add mode, and
        ''' merge spans.
        ''' </summary>
        Private Sub SaveReferOut()
            Dim cvRef As XmlElement = moCsRoot

            If cvRef Is Nothing Then Exit Sub

            Dim itrRef, itrStype, itrTwips As XmlElement
            Dim strRowCol, strRef, strSave As String

            Dim ro, ref, rowstd As Integer
            Dim hs As Hashtable
            Dim rowref, colstd As Integer

            For Each itrRef In cvRef.ChildNodes
                ' Sheet numbers in the XML start at 1, while the moArrV index starts at 0.
                rowref = CInt(itrRef.GetAttribute("r") - 1)
                For Each itrStype In itrRef.ChildNodes
                    strRowCol = ""
                    ro = CInt(itrStype.GetAttribute("r"))
                    ref = CInt(itrStype.GetAttribute("c"))
                    ' The cell hashtable is addressed as sheet, then row r, then column c. It must
                    ' already exist, or the appendProp calls receive Nothing.
                    hs = CType(moArrV(rowref)(ro)(ref), Hashtable)
                    itrTwips = CType(itrStype.SelectSingleNode("c:RefStype"), XmlElement)
                    If itrTwips IsNot Nothing Then
                        strRowCol = itrTwips.GetAttribute("tw")
                        appendProp(hs, "RefTwips", strRowCol)
                        strRef = itrTwips.InnerText
                        ' When the element has no inner text, the tw value serves as the
                        ' expression.
                        If strRef = "" Then strRef = strRowCol

                        ' TypeName returns the runtime class name, so this applies only to a plain
                        ' BaseBook and not to a subclass. With the option on, tw="0" and text
                        ' "A1+B1" store an empty RefExpr.
                        If TypeName(Me) = "BaseBook" AndAlso GetWorkBookOptions(moOptions, "CopyReferFormula", "ROEquSav") = "true" Then
                            If IsNumeric(strRowCol) Then
                                strRef = IIf(CDbl(strRowCol) = 0, "", strRef)
                            End If
                        End If
                        appendProp(hs, "RefExpr", strRef)
                    End If

                    strSave = itrStype.GetAttribute("addset")
                    If strSave.Length > 0 Then
                        appendProp(hs, "RefAddMode", strSave)
                    End If

                    ' rz and cz give the end row and end column of the span. When they are absent,
                    ' the span ends on the start cell and no merge is made.
                    If (Not itrStype.Attributes.GetNamedItem("rz") Is Nothing) Then
                        rowstd = CInt(itrStype.GetAttribute("rz"))
                    Else
                        rowstd = ro
                    End If

                    If (Not itrStype.Attributes.GetNamedItem("cz") Is Nothing) Then
                        colstd = CInt(itrStype.GetAttribute("cz"))
                    Else
                        colstd = ref
                    End If

                    If (rowstd > ro) OrElse (colstd > ref) Then
                        MergeCellFormats(rowref, ro, ref, rowstd, colstd)
                    End If

                Next
            Next
        End Sub

        ''' <summary>
        ''' Merges the rectangle from (ro, ref) to (rowstd2, colstd2) on sheet rowref. The anchor
        ''' keeps its content and the other cells are marked as covered.
        ''' </summary>
        Private Sub MergeCellFormats(ByVal rowref As Integer, ByVal ro As Integer, ByVal ref As Integer, ByVal rowstd2 As Integer, ByVal colstd2 As Integer)
            '合并单元格
            Dim Hs As Hashtable
            Dim eps, vc As ArrayList
            Dim rowi, z As Integer

            Hs = CType(moArrV(rowref)(ro)(ref), Hashtable)

            ' An anchor whose Merge already equals editStyle.VisibitiHidden is left untouched, and
            ' nothing is reported for it.
            If Hs.ContainsKey("Merge") AndAlso Hs("Merge") = editStyle.VisibitiHidden Then Return

            If rowstd2 > ro Then
                ' Spans count both ends. For example, ro=2 and rowstd2=4 give RowStd 3, and a
                ' single-row merge gets no RowStd at all.
                appendProp(Hs, "RowStd", rowstd2 - ro + 1)
            End If

            If colstd2 > ref Then
                appendProp(Hs, "ColStd", colstd2 - ref + 1)
            End If

            ' The anchor is reported with its row and column spans and its merge text properties.
            ' Covered cells are reported below with the marker "-5" and zero spans.
            If Me.mhResult IsNot Nothing Then
                PushMerge(Me.mhResult, rowref, ro, ref, CStr(getProp(Hs, "MergeExcloudAddr", "")), CStr(getProp(Hs, "MergeExcloudText", "")), CStr(""), rowstd2 - ro + 1, colstd2 - ref + 1, CStr(getProp(Hs, "MergeCellText", "")))
            End If

            eps = CType(moArrV(rowref), ArrayList)

            For k As Integer = 0 To rowstd2 - ro
                rowi = ro + k
                ' Rows past the end of the sheet stop the whole walk, while columns past the end
                ' of a row stop only that row, so a clipped rectangle is merged only as far as
                ' cells exist.
                If rowi >= eps.Count Then Exit For
                vc = CType(eps(rowi), ArrayList)
                For h As Integer = 0 To colstd2 - ref
                    If k = 0 AndAlso h = 0 Then Continue For

                    z = ref + h
                    If z >= vc.Count Then Exit For
                    Hs = CType(vc(z), Hashtable)

                    ' Covered cells lose any reference or span of their own, so only the anchor
                    ' carries them.
                    appendProp(Hs, "Merge", -5)
                    removeProp(Hs, "RefExpr")
                    removeProp(Hs, "RefTwips")
                    removeProp(Hs, "ColStd")
                    removeProp(Hs, "RowStd")


                    ' Offsets from the anchor are stored only when they are non-zero. A cell in
                    ' the anchor's row gets no vertical offset, and a cell in its column gets no
                    ' horizontal offset.
                    If k > 0 Then
                        appendProp(Hs, conVertMerge, k)
                    End If

                    If h > 0 Then
                        appendProp(Hs, conHoriMerge, h)
                    End If

                    If Me.mhResult IsNot Nothing Then
                        If k <> 0 OrElse h <> 0 Then
                            PushMerge(Me.mhResult, rowref, rowi, z, "", "", (-5).ToString(), 0, 0, "")
                        End If

                    End If
                Next h
            Next k
        End Sub

        ''' <summary>
        ''' Applies each c:InputPos block to the cells through rowchange, and merges them according
        ''' to the block's layout kind (tr) and repeat mode (cl).
        ''' </summary>
        Private Sub SaveInputOut()
            Dim reven As Boolean
            Dim rowi, keyi, coli, hori, verti, colend, vstrCL, k As Integer
            Dim itrNRow As XmlElement
            Dim itrInput As XmlNodeList
            Dim itrStype As XmlElement
            Dim stylein As editStyle
            Dim mergefc, rowst, colst As String
            mergefc = ""

            itrInput = moTsNode.GetElementsByTagName("c:InputPos")
            For Each itrNRow In itrInput
                ' r is the 1-based sheet number. The h and w strings are joined as text, so h="1"
                ' and w="3" give the merge code "13".
                rowi = CInt(itrNRow.GetAttribute("r") - 1)
                keyi = CInt(itrNRow.GetAttribute("tr"))
                rowst = itrNRow.GetAttribute("h")
                colst = itrNRow.GetAttribute("w")
                mergefc = rowst + colst
                For Each itrStype In itrNRow.ChildNodes
                    hori = CInt(itrStype.GetAttribute("th"))
                    coli = CInt(itrStype.GetAttribute("c"))
                    verti = CInt(itrStype.GetAttribute("tw"))
                    colend = CInt(itrStype.GetAttribute("tc"))
                    vstrCL = CInt(itrStype.GetAttribute("cl"))
                    ' The default style is cantEdit for a read-only book and textbox otherwise. It
                    ' is written to SUPVAL2 on the element passed to rowchange.
                    stylein = CType(IIf(sgWSKCfx6A.IsReadOnly, editStyle.cantEdit, editStyle.textbox), editStyle)
                    If itrStype.Attributes.GetNamedItem("STYLE") IsNot Nothing AndAlso itrStype.GetAttribute("STYLE") <> "" Then

                        stylein = CType(CInt(itrStype.GetAttribute("STYLE")), editStyle)
                        ' In a read-only book, an explicit style above -1 is forced to cantEdit.
                        ' When the book is not read-only, an explicit STYLE leaves SUPVAL2 as it
                        ' was.
                        If sgWSKCfx6A.IsReadOnly And CInt(stylein) > -1 Then
                            stylein = editStyle.cantEdit
                            itrStype.SetAttribute("SUPVAL2", CStr(CInt(stylein)))
                        End If
                    Else
                        itrStype.SetAttribute("SUPVAL2", CStr(CInt(stylein)))
                    End If

                    ' th and tw are the start and end rows, and c and tc are the start and end
                    ' columns.
                    Select Case keyi
                        Case twipKey.MangerBegin
                            reven = (verti > hori) Or (colend > coli)
                            rowchange(rowi, hori, coli, itrStype, mergefc)
                            If reven Then MergeCellFormats(rowi, hori, coli, verti, colend)
                        ' Merges each row of the range separately across the columns. For example,
                        ' th=3, tw=5, c=1, tc=2 give three merges: columns 1–2 on rows 3, 4 and 5.
                        Case twipKey.HorizonBegin
                            reven = colend > coli
                            For k = hori To verti
                                rowchange(rowi, k, coli, itrStype, mergefc)
                                If reven Then MergeCellFormats(rowi, k, coli, k, colend)
                            Next
                        ' Merges each column of the range separately down the rows, starting at
                        ' row th.
                        Case twipKey.VerticalBegin
                            reven = verti > hori
                            For k = coli To colend
                                rowchange(rowi, hori, k, itrStype, mergefc)
                                If reven Then MergeCellFormats(rowi, hori, k, verti, k)
                            Next
                        Case twipKey.RepeatColBegin
                            ' RepeatZero sends every cell of the rectangle to rowchange with no
                            ' merging. The other two modes repeat a horizontal or a vertical
                            ' merge.
                            Select Case vstrCL
                                Case twipKey.RepeatZero
                                    reven = False
                                    mergefc = rowst + colst
                                    For y As Integer = hori To verti
                                        For x As Integer = coli To colend
                                            rowchange(rowi, y, x, itrStype, mergefc)
                                        Next
                                    Next
                                Case twipKey.RepeatEqual
                                    reven = colend > coli
                                    ' mergefc is reset only at the start of each InputPos block or
                                    ' by RepeatZero. A code changed here or under RepeatRow
                                    ' therefore carries over to the later children of the same
                                    ' block.
                                    mergefc = rowst + "1"
                                    For k = hori To verti
                                        rowchange(rowi, k, coli, itrStype, mergefc)
                                        If reven Then MergeCellFormats(rowi, k, coli, k, colend)
                                    Next
                                Case twipKey.RepeatRow
                                    reven = verti > hori
                                    mergefc = "2" + colst
                                    For k = coli To colend
                                        rowchange(rowi, hori, k, itrStype, mergefc)
                                        If reven Then MergeCellFormats(rowi, hori, k, verti, k)
                                    Next
                            End Select
                    End Select
                Next itrStype
            Next itrNRow

        End Sub

#End Region

    End Class
End Namespace
