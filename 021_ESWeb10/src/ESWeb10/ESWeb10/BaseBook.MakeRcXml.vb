' Builds an XML record of entered cell values from the sheet template held in moTpRoot. Each value
' is read from ArrV through getCellVal, and required-cell errors can be collected into errSpec.
' Each template Sheet maps to an Area element inside one Rc element, keyed by the sheet's style.
' Its child cells become Td elements in Tr rows, laid out by the sheet's type attribute: 1 gives a
' single fixed row, 2 or 3 give records repeated along columns or rows, and 4 gives a
' two-dimensional grid. Sheets sharing a style write into the same Area and reuse its rows by
' position. In print mode values pass through moFormat, and ClearDelTrN and writeTxtValToValue run
' once all sheets are built.
Option Strict Off
Option Explicit On

Imports ESCal3
Imports ESCalCln10
Imports CLDBCommon

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Returns an empty string when no template is loaded. hasError, errSheetNo and errSpec are
    ''' outputs that only accumulate. errSheetNo keeps the first sheet that failed, and later
    ''' failures only append Hashtable items to errSpec, so callers that set needChkNull must pass a
    ''' list. In print mode with sh set, only the Sheet whose sheetNo attribute equals sh is
    ''' processed, and sh uses the template's numbering, not the zero-based index used below.
    ''' </summary>
    Public Function makeRcXml(Optional ByVal moTpRootOld As System.Xml.XmlElement = Nothing, Optional ByVal topTagIsRc As Boolean = True, Optional ByVal needChkNull As Boolean = False, Optional ByVal needChkDataType As Boolean = False, Optional ByRef hasError As Boolean = False, Optional ByRef errSheetNo As Integer = -1, Optional ByRef errSpec As ArrayList = Nothing, Optional ByRef useForPrint As Boolean = False, Optional ByRef sh As Integer = -1, Optional ByVal mRm As System.Resources.ResourceManager = Nothing) As String
        If (moTpRoot Is Nothing) Then
            Return String.Empty
        End If
        Dim okToDel As Boolean
        Dim okShowRow As Boolean
        Dim i As Integer, r As Integer, c As Integer
        Dim rowNo As Integer, colNo As Integer
        Dim doc As System.Xml.XmlDocument
        Dim lastIdx As Integer
        Dim j As Integer
        Dim Rc As System.Xml.XmlElement
        Dim Td As System.Xml.XmlElement
        Dim oSheets As Xml.XmlNodeList
        Dim Sheets As System.Xml.XmlElement
        Dim Areas As System.Xml.XmlElement
        Dim Area As System.Xml.XmlElement
        Dim TrNew As System.Xml.XmlElement = Nothing
        Dim RcNewOld As Xml.XmlElement = Nothing
        Dim isNew As Boolean = False
        Dim childR As Integer
        Dim csI As Integer

        Dim TrStyle As String
        Dim val As String

        Dim sheetNo As Integer

        Dim DTp As Integer
        Dim ra As Integer
        Dim ca As Integer

        Dim iFormat As String

        ' nullM gathers the current row's empty required cells as entries of the form
        ' ",col/row/assist". nullMAll collects the entries of every row of a type 4 sheet. Both
        ' are cleared at the start of each sheet.
        Dim nullM As String = ""
        Dim nullMAll As String = ""

        Dim errSpecS As String
        Dim errSpecSa() As String
        Dim errSpecItem As Hashtable

        okShowRow = True
        okToDel = True
        doc = New System.Xml.XmlDocument

        Dim currSheetStyle As String = ""
        Dim UDAstyle As String = ""

        ' Outside print mode, or when no sheet is chosen, every Sheet element under the template
        ' root is processed in document order.
        If Not useForPrint OrElse sh = -1 Then
            oSheets = moTpRoot.GetElementsByTagName("Sheet")
        Else
            oSheets = moTpRoot.SelectNodes("Sheet[@sheetNo='" & sh & "']")
        End If

        ' Rc always starts empty here, so the Area lookups below only find areas created by
        ' earlier sheets of this same call.
        Rc = Nothing
        If Rc Is Nothing Then
            Rc = doc.CreateElement("Rc")
            isNew = True
        End If

        Dim tableIndex As Integer
        Dim needHide As Boolean

        '所有Sheet
        For Each Sheets In oSheets
            nullM = ""
            nullMAll = ""
            ' The template numbers sheets from 1, while ArrV and errSpec use a zero-based index,
            ' so a sheetNo attribute of "3" gives index 2.
            sheetNo = CInt(Sheets.GetAttribute("sheetNo") - 1)

            tableIndex = CInt(Sheets.GetAttribute("type"))

            currSheetStyle = Sheets.GetAttribute("style")

            ' Areas are matched by style, so a second sheet with an already-seen style reuses that
            ' Area and its rows instead of adding a new one.
            Area = CType(Rc.SelectSingleNode("Area[@style='" & currSheetStyle & "']"), Xml.XmlElement)
            '取得地區對照表
            If Area Is Nothing Then
                isNew = True
            Else
                isNew = False
                ' For grid sheets, startCol and startRow hold the grid's column and row counts
                ' rather than positions. For example, sCol 2 and eCol 4 give startCol 3. They are
                ' recomputed on every visit, so the last sheet with this style sets the grid size.
                If tableIndex = 4 Then
                    Areas = CType(Sheets.SelectSingleNode("TableData"), Xml.XmlElement)
                    Area.SetAttribute("startCol", CStr(CLng(Areas.GetAttribute("eCol")) - CLng(Areas.GetAttribute("sCol")) + 1))
                    Areas = CType(Sheets.SelectSingleNode("TableData"), Xml.XmlElement)
                    Area.SetAttribute("startRow", CStr(CLng(Areas.GetAttribute("eRow")) - CLng(Areas.GetAttribute("sRow")) + 1))
                End If
            End If

            If isNew Then
                Area = doc.CreateElement("Area")
                Rc.AppendChild(Area)
                Area.SetAttribute("style", currSheetStyle)
                If tableIndex = 4 Then
                    Areas = CType(Sheets.SelectSingleNode("TableData"), Xml.XmlElement)
                    Area.SetAttribute("startCol", CStr(CLng(Areas.GetAttribute("eCol")) - CLng(Areas.GetAttribute("sCol")) + 1))
                    Areas = CType(Sheets.SelectSingleNode("TableData"), Xml.XmlElement)
                    Area.SetAttribute("startRow", CStr(CLng(Areas.GetAttribute("eRow")) - CLng(Areas.GetAttribute("sRow")) + 1))
                End If
            End If

            If tableIndex = 1 Then
                ' A single-row sheet keeps exactly one Tr. An Area that exists but has no rows
                ' gets a new one, and otherwise its first row is reused.
                If isNew OrElse Area.ChildNodes.Count = 0 Then
                    isNew = True
                    TrNew = doc.CreateElement("Tr")
                    TrNew.SetAttribute("Ra", CStr(1))

                    Area.AppendChild(TrNew)
                Else
                    TrNew = CType(Area.FirstChild, System.Xml.XmlElement)
                End If

                For Each Td In Sheets.ChildNodes
                    TrStyle = Td.GetAttribute("style")
                    colNo = CInt(Td.GetAttribute("c"))
                    rowNo = CInt(Td.GetAttribute("r"))
                    DTp = CInt(Td.GetAttribute("DTp"))

                    ' Each template cell gives its own absolute column and row, so every cell of
                    ' this sheet writes into the one shared Tr.
                    val = getCellVal(ArrV, sheetNo, colNo, rowNo, hasError, errSheetNo, errSpec, needChkDataType, DTp, UDAstyle)

                    ' A cell counts as filled when its value is non-empty. For DTp 1 the marker
                    ' "<-1>" also counts as empty. The same test is repeated in the other layouts.
                    If (DTp <> 1 AndAlso val <> "") OrElse (DTp = 1 AndAlso val <> "<-1>" AndAlso val <> "") Then
                        okShowRow = False
                    Else
                        If needChkNull AndAlso Td.GetAttribute("notNull") = 1 Then
                            nullM = nullM & "," & colNo.ToString & "/" & rowNo.ToString
                        End If
                    End If

                    ' Single-row sheets report each empty required cell directly, with numeric col
                    ' and row values. The repeated layouts instead store the strings taken from
                    ' their nullM entries.
                    If needChkNull AndAlso Td.GetAttribute("notNull") = 1 AndAlso ((DTp <> 1 AndAlso val = "") OrElse (DTp = 1 AndAlso (val = "<-1>" OrElse val = ""))) Then
                        If Not hasError Then
                            hasError = True
                            errSheetNo = sheetNo
                        End If
                        errSpecItem = New Hashtable
                        errSpecItem.Add("sheetNo", (sheetNo))
                        errSpecItem.Add("col", colNo)
                        errSpecItem.Add("row", rowNo)
                        errSpecItem.Add("error", "notNull")

                        If Td.GetAttribute("uDA_Assist_Input") <> "" Then
                            errSpecItem.Add("uDA_Assist_Input", Td.GetAttribute("uDA_Assist_Input"))
                        End If
                        errSpec.Add(errSpecItem)
                    End If

                    ' Td elements are matched by style, so sheets sharing a style overwrite the
                    ' same Td rather than adding duplicates.
                    RcNewOld = CType(TrNew.SelectSingleNode("Td[@style='" & TrStyle & "']"), Xml.XmlElement)
                    If RcNewOld Is Nothing Then
                        RcNewOld = doc.CreateElement("Td")
                        TrNew.AppendChild(RcNewOld)
                        With RcNewOld
                            .SetAttribute("style", Td.GetAttribute("style"))
                            ' Lock values -1 and -3 are written as 0, and any other lock value is
                            ' copied unchanged.
                            .SetAttribute("lock", CStr(IIf(Td.GetAttribute("lock") = -1 OrElse Td.GetAttribute("lock") = -3, 0, Td.GetAttribute("lock"))))
                            .SetAttribute("DTp", CStr(DTp))
                        End With
                    End If
                    ' In print mode, DTp 7 cells skip style formatting. Cells marked Hide "Y" get
                    ' an empty val, and others get the formatted UDAstyle text.
                    If useForPrint Then
                        If DTp <> 7 Then
                            moFormat.getValByStyle(TrStyle, val, UDAstyle)
                        End If
                        If Td.GetAttribute("Hide") = "Y" Then
                            RcNewOld.SetAttribute("val", "")
                        Else
                            RcNewOld.SetAttribute("val", UDAstyle)
                        End If
                        If DTp = 6 Then
                            setUdaTdVal(RcNewOld, sheetNo, colNo, rowNo)
                        End If
                    End If

                    ' A date cell is stored as the number from PubWeb.dateToNum. If that result is
                    ' not numeric, the val attribute keeps whatever was written before.
                    If DTp = 3 AndAlso IsDate(val) Then
                        val = CStr(PubWeb.dateToNum(val))
                        If IsNumeric(val) Then
                            RcNewOld.SetAttribute("val", val)
                        End If
                    Else
                        RcNewOld.SetAttribute("val", val)
                    End If
                Next

                ' A single-row area always reports nullM as 1, matching its one Tr.
                Area.SetAttribute("nullM", CStr(1))

            ElseIf tableIndex = 2 OrElse tableIndex = 3 Then
                '自由列(行)
                c = CInt(Sheets.GetAttribute("c"))
                r = CInt(Sheets.GetAttribute("r"))
                childR = 0
                okShowRow = True

                If tableIndex = 2 Then
                    ' lastIdx is the last offset from the start position, so the loop makes
                    ' lastIdx + 1 records. For example, c 3 and cols 7 give offsets 0 to 4, which
                    ' cover columns 3 to 7.
                    lastIdx = CInt(Sheets.GetAttribute("cols") - c)
                Else
                    lastIdx = CInt(Sheets.GetAttribute("rows") - r)
                End If

                For i = 0 To lastIdx
                    okShowRow = True

                    ' The record at position childR reuses an Area row left by an earlier sheet
                    ' with the same style, and a new Tr is appended only past the existing rows.
                    If childR > Area.ChildNodes.Count - 1 Then
                        isNew = True
                        TrNew = doc.CreateElement("Tr")
                        Area.AppendChild(TrNew)
                        ' Ra is the record's offset plus one, so it keeps the source position even
                        ' after blank records have been removed. A blank first record followed by
                        ' a filled one leaves a single row with Ra 2.
                        TrNew.SetAttribute("Ra", CStr(i + 1))
                    Else
                        isNew = False
                        TrNew = CType(Area.ChildNodes(childR), System.Xml.XmlElement)
                        TrNew.SetAttribute("Ra", CStr(i + 1))
                    End If

                    childR = childR + 1

                    ' Type 2 walks along columns and takes each cell's row from the template. Type
                    ' 3 walks down rows and takes each cell's column from the template.
                    If tableIndex = 2 Then
                        colNo = c + i
                    Else
                        rowNo = r + i
                    End If

                    For Each Td In Sheets.ChildNodes
                        TrStyle = Td.GetAttribute("style")
                        If tableIndex = 2 Then
                            rowNo = CInt(Td.GetAttribute("r"))
                        Else
                            colNo = CInt(Td.GetAttribute("c"))
                        End If
                        DTp = CInt(Td.GetAttribute("DTp"))

                        val = getCellVal(ArrV, sheetNo, colNo, rowNo, hasError, errSheetNo, errSpec, needChkDataType, DTp, UDAstyle)

                        If (DTp <> 1 AndAlso val <> "") OrElse (DTp = 1 AndAlso val <> "<-1>" AndAlso val <> "") Then
                            okShowRow = False
                        Else
                            ' Each entry carries a third slash-separated part for the cell's
                            ' uDA_Assist_Input, which may be empty. For example, column 3, row 5
                            ' with no assist text gives ",3/5/".
                            If needChkNull AndAlso Td.GetAttribute("notNull") = 1 Then
                                nullM = nullM & "," & colNo.ToString & "/" & rowNo.ToString
                                nullM &= "/"
                                If Td.GetAttribute("uDA_Assist_Input") <> "" Then
                                    nullM &= Td.GetAttribute("uDA_Assist_Input")
                                End If
                            End If
                        End If

                        ' A newly created row has no Td yet, so it always gets fresh cells. An
                        ' existing row is searched by style first.
                        If Not isNew Then
                            RcNewOld = CType(TrNew.SelectSingleNode("Td[@style='" & TrStyle & "']"), Xml.XmlElement)
                        End If
                        If RcNewOld Is Nothing OrElse isNew Then
                            RcNewOld = doc.CreateElement("Td")
                            TrNew.AppendChild(RcNewOld)
                            With RcNewOld
                                .SetAttribute("style", Td.GetAttribute("style"))
                                .SetAttribute("lock", CStr(IIf(Td.GetAttribute("lock") = -1 OrElse Td.GetAttribute("lock") = -3, 0, Td.GetAttribute("lock"))))
                                .SetAttribute("DTp", CStr(DTp))
                            End With
                        End If
                        If useForPrint Then
                            If DTp <> 7 Then
                                moFormat.getValByStyle(TrStyle, val, UDAstyle)
                            End If
                            If Td.GetAttribute("Hide") = "Y" Then
                                RcNewOld.SetAttribute("val", "")
                            Else
                                RcNewOld.SetAttribute("val", UDAstyle)
                            End If
                            Select Case DTp
                                Case 6, 22, 23
                                    setUdaTdVal(RcNewOld, sheetNo, colNo, rowNo)
                            End Select
                        End If

                        If DTp = 3 AndAlso IsDate(val) Then
                            val = CStr(PubWeb.dateToNum(val))
                            If IsNumeric(val) Then
                                RcNewOld.SetAttribute("val", val)
                            End If
                        Else
                            RcNewOld.SetAttribute("val", val)
                        End If
                    Next
                    ' showRow is 1 when every cell of the record is empty and 0 when any cell
                    ' holds a value.
                    If okShowRow Then
                        TrNew.SetAttribute("showRow", CStr(1))
                    Else
                        TrNew.SetAttribute("showRow", CStr(0))
                    End If

                    ' A blank record that created its own row is removed, and childR steps back so
                    ' the next record takes that slot. A blank row that already existed from an
                    ' earlier sheet is kept, with showRow 1.
                    If okShowRow AndAlso isNew Then
                        'delete the row
                        Area.RemoveChild(TrNew)
                        childR = childR - 1
                    End If

                    ' Required cells are reported only for records that hold some data, so a
                    ' wholly blank record is not an error.
                    If needChkNull AndAlso Not okShowRow AndAlso nullM <> "" Then
                        If Not hasError Then
                            hasError = True
                            errSheetNo = sheetNo
                        End If

                        ' Dropping the leading comma and splitting gives one entry per cell. For
                        ' example, ",3/5/,3/6/X" becomes "3/5/" and "3/6/X", which yield col 3,
                        ' row 5, no assist text, and col 3, row 6, assist "X".
                        nullM = nullM.Substring(1)

                        errSpecSa = nullM.Split(","c)

                        For csI = 0 To UBound(errSpecSa)
                            errSpecItem = New Hashtable
                            errSpecItem.Add("sheetNo", (sheetNo))
                            errSpecItem.Add("col", Split(errSpecSa(csI), "/")(0))
                            errSpecItem.Add("row", Split(errSpecSa(csI), "/")(1))
                            errSpecItem.Add("error", "notNull")

                            If Split(errSpecSa(csI), "/")(2) <> "" Then
                                errSpecItem.Add("uDA_Assist_Input", Split(errSpecSa(csI), "/")(2))
                            End If

                            errSpec.Add(errSpecItem)
                        Next csI

                    End If
                    nullM = ""
                Next
                ' When every record was blank and removed, the last removed row is appended again
                ' with showRow 1, so the Area still holds one blank Tr and reports nullM 0.
                If childR = 0 Then
                    TrNew.SetAttribute("showRow", CStr(1))
                    If TrNew IsNot Nothing Then
                        Area.AppendChild(TrNew)
                    End If
                    Area.SetAttribute("nullM", CStr(0))
                Else
                    ' Otherwise nullM holds the number of Tr rows kept for this sheet.
                    Area.SetAttribute("nullM", CStr(childR))
                End If
            ElseIf tableIndex = 4 Then
                '自由列行

                'Table的元素
                Td = CType(Sheets.SelectSingleNode("TableData"), Xml.XmlElement)
                ' The grid size comes from the counts stored on the Area above. TableData's sCol
                ' and sRow give the grid's first column and row.
                ra = CInt(Area.GetAttribute("startRow"))
                ca = CInt(Area.GetAttribute("startCol"))
                c = CInt(Td.GetAttribute("sCol"))
                r = CInt(Td.GetAttribute("sRow"))
                childR = 0

                needHide = False

                ' Columns form the outer loop, so rows are numbered column by column. With 2
                ' columns and 3 rows, Ra values 1 to 3 belong to the first column and 4 to 6 to
                ' the second.
                For i = 0 To ca - 1
                    For j = 0 To ra - 1
                        okShowRow = True
                        okToDel = True
                        If childR > Area.ChildNodes.Count - 1 Then
                            isNew = True
                            TrNew = doc.CreateElement("Tr")
                            Area.AppendChild(TrNew)
                            TrNew.SetAttribute("Ra", CStr(childR + 1))
                        Else
                            isNew = False
                            TrNew = CType(Area.ChildNodes(childR), System.Xml.XmlElement)
                            TrNew.SetAttribute("Ra", CStr(childR + 1))
                        End If
                        childR = childR + 1
                        ' Each grid row records its absolute column and row, taken from the grid
                        ' start plus the loop offsets.
                        TrNew.SetAttribute("c", CStr(i + c))
                        TrNew.SetAttribute("r", CStr(j + r))

                        For Each Td In Sheets.ChildNodes
                            TrStyle = Td.GetAttribute("style")
                            DTp = CInt(Td.GetAttribute("DTp"))
                            iFormat = Td.GetAttribute("format")
                            ' The format attribute selects which coordinates follow the grid
                            ' position. Format 0 moves both, 1 moves only the column, and 2 moves
                            ' only the row. For other values colNo and rowNo keep the values from
                            ' the previous cell.
                            If iFormat = CStr(0) Then
                                colNo = c + i
                                rowNo = r + j
                            ElseIf iFormat = CStr(1) Then
                                colNo = c + i
                                rowNo = CInt(Td.GetAttribute("r"))
                            ElseIf iFormat = CStr(2) Then
                                colNo = CInt(Td.GetAttribute("c"))
                                rowNo = r + j
                            End If
                            val = getCellVal(ArrV, sheetNo, colNo, rowNo, hasError, errSheetNo, errSpec, needChkDataType, DTp, UDAstyle)

                            ' okShowRow goes false only when a filled cell has Hide "0", so filled
                            ' hidden cells do not make a row count for error reporting.
                            If (DTp <> 1 AndAlso val <> "") OrElse (DTp = 1 AndAlso val <> "<-1>" AndAlso val <> "") Then
                                If Td.GetAttribute("Hide") = "0" Then
                                    okShowRow = False
                                End If
                            End If
                            ' okToDel tracks whether any cell is filled, whatever its Hide value,
                            ' and it alone drives showRow. Grid rows are never removed.
                            If (DTp <> 1 AndAlso val <> "") OrElse (DTp = 1 AndAlso val <> "<-1>" AndAlso val <> "") Then
                                okToDel = False
                            Else
                                If needChkNull AndAlso Td.GetAttribute("notNull") = 1 Then
                                    errSpecS = (colNo).ToString & "/" & (rowNo).ToString
                                    ' A leading comma and a trailing slash make the match whole-cell.
                                    ' For example, ",1/2/" is not found inside ",11/2/,", so the same
                                    ' cell is reported only once per sheet.
                                    If ("," & nullMAll & ",").IndexOf("," & errSpecS & "/") < 0 Then
                                        nullM = nullM & "," & errSpecS & "/" & Td.GetAttribute("uDA_Assist_Input")
                                    End If

                                    ' needHide is cleared only before the grid loops. Once an
                                    ' empty required cell with Hide "0" is seen, every later row
                                    ' of this sheet passes the reporting test below.
                                    If Td.GetAttribute("Hide") = "0" Then
                                        needHide = True
                                    End If
                                End If
                            End If

                            If Not isNew Then
                                RcNewOld = CType(TrNew.SelectSingleNode("Td[@style='" & TrStyle & "']"), Xml.XmlElement)
                            End If
                            If isNew OrElse RcNewOld Is Nothing Then
                                RcNewOld = doc.CreateElement("Td")
                                TrNew.AppendChild(RcNewOld)
                                With RcNewOld
                                    .SetAttribute("style", Td.GetAttribute("style"))
                                    .SetAttribute("lock", CStr(IIf(Td.GetAttribute("lock") = -1 OrElse Td.GetAttribute("lock") = -3, 0, Td.GetAttribute("lock"))))
                                    .SetAttribute("DTp", CStr(DTp))
                                End With
                            End If
                            If useForPrint Then
                                If DTp <> 7 Then
                                    moFormat.getValByStyle(TrStyle, val, UDAstyle)
                                End If
                                If Td.GetAttribute("Hide") = "Y" Then
                                    RcNewOld.SetAttribute("val", "")
                                Else
                                    RcNewOld.SetAttribute("val", UDAstyle)
                                End If
                            End If

                            If DTp = 3 AndAlso IsDate(val) Then
                                val = CStr(PubWeb.dateToNum(val))
                                If IsNumeric(val) Then
                                    RcNewOld.SetAttribute("val", val)
                                End If
                            Else
                                RcNewOld.SetAttribute("val", val)
                            End If
                        Next
                        If okToDel Then
                            TrNew.SetAttribute("showRow", CStr(1))
                        Else
                            TrNew.SetAttribute("showRow", CStr(0))
                        End If
                        ' A row's missing cells join nullMAll only if the row has a visible filled
                        ' cell or needHide is set. Otherwise they are dropped when nullM is
                        ' cleared.
                        If needChkNull AndAlso (Not okShowRow OrElse needHide) AndAlso nullM <> "" Then
                            nullMAll = nullMAll & nullM
                        End If

                        nullM = ""
                    Next
                Next

                ' Grid errors are reported once per sheet after all rows, using the same
                ' ",col/row/assist" entry format that the free-row layout splits.
                If nullMAll <> "" Then
                    If Not hasError Then
                        hasError = True
                        errSheetNo = sheetNo
                    End If

                    nullMAll = nullMAll.Substring(1)

                    errSpecSa = nullMAll.Split(","c)

                    For csI = 0 To UBound(errSpecSa)
                        errSpecItem = New Hashtable
                        errSpecItem.Add("sheetNo", (sheetNo))
                        errSpecItem.Add("col", Split(errSpecSa(csI), "/")(0))
                        errSpecItem.Add("row", Split(errSpecSa(csI), "/")(1))
                        errSpecItem.Add("error", "notNull")

                        ' The third part of each entry holds that cell's uDA_Assist_Input.
                        If Split(errSpecSa(csI), "/")(2) <> "" Then
                            errSpecItem.Add("uDA_Assist_Input", Split(errSpecSa(csI), "/")(2))
                        End If

                        errSpec.Add(errSpecItem)
                    Next csI
                End If
                ' For grid sheets nullM holds the total number of Tr rows, which is columns times
                ' rows.
                Area.SetAttribute("nullM", CStr(childR))
            End If
        Next

        ' These calls run only after every sheet's Area is complete, and they receive the finished
        ' Rc together with the chosen sheet.
        If useForPrint Then
            Call ClearDelTrN(moTpRoot, Rc, sh)
            Call writeTxtValToValue(ArrV, sh)
        End If

        ' With topTagIsRc set, the record is wrapped in an extra Rc element, so the string has the
        ' form "<Rc><Rc>...</Rc></Rc>". Otherwise the bare Rc is returned.
        If topTagIsRc Then
            Dim tempRc As System.Xml.XmlElement
            tempRc = doc.CreateElement("Rc")
            tempRc.AppendChild(Rc)
            Return tempRc.OuterXml
        End If
        Return Rc.OuterXml
    End Function
#End If

End Class
End Namespace
