' Turns cell references into absolute row and column numbers plus a text form relative to a base
' cell, then uses them to build XML range elements. References can be R1C1 text with bracketed
' relative offsets or A1 text with $ absolute markers. areaBound splits a start:end spec, sends
' each side to CellParse or CellParseRng, and puts the pair in order. fs_insertPc runs it for each
' reference node and writes pc elements holding sheet and bounds. Sheet size limits come from the
' module-level Excel object m_oXl, and the XML lookups share the module-level document moXML,
' which f_currentSheet reloads.
Partial Module modGetWebContent


    Private Enum Enum_ChartGroupType
        AreaGroups = 1
        BarGroups = 2
        ColumnGroups = 3
        DoughnutGroups = 4
        LineGroups = 5
        PieGroups = 6
    End Enum

    ''' <summary>
    ''' Holds one parsed corner. r and c are absolute row and column numbers, and rtext and ctext
    ''' give the same position as text: either an absolute number or an offset from the base cell
    ''' such as "+2", "-1" or "0".
    ''' </summary>
    Private Structure tArea
        Public r As Integer
        Public c As Integer
        Public rtext As String
        Public ctext As String
    End Structure

    ''' <summary>
    ''' Parses spec into its start and end corners relative to base cell r,c, and returns True only
    ''' if both sides parse; a side that is absent stays zeroed. The displacement shifts only the
    ''' start corner.
    ''' </summary>
    Private Function areaBound(ByVal spec As String, ByVal r As Integer, ByVal c As Integer, ByRef area1 As tArea, ByRef area2 As tArea, Optional ByRef errMsg As String = "", Optional displaceR As Integer = 0, Optional displaceC As Integer = 0) As Boolean
        On Error GoTo errProc
        areaBound = False
        '
        area1.rtext = ""
        area1.ctext = ""
        area1.r = 0
        area1.c = 0
        ' Structure assignment copies, so area2 also starts with zero numbers and empty text.
        area2 = area1
        '
        Dim i As Integer
        i = InStr(spec, ":")
        Dim sStart As String
        Dim sEnd As String
        If i = 0 Then
            sStart = spec
            sEnd = ""
        Else
            sStart = Mid(spec, 1, i - 1)
            sEnd = Mid(spec, i + 1)
        End If
        '
        If sStart <> "" Then
            If isR1C1(sStart) Then
                If CellParse(sStart, r, c, area1, errMsg) = False Then Exit Function
            Else
                If CellParseRng(sStart, r, c, area1, errMsg, displaceR, displaceC) = False Then Exit Function
            End If
        End If

        '
        If sEnd <> "" Then
            If isR1C1(sEnd) Then
                If CellParse(sEnd, r, c, area2, errMsg) = False Then Exit Function
            Else
                If CellParseRng(sEnd, r, c, area2, errMsg, 0, 0) = False Then Exit Function
            End If
        End If
        '
        Dim tNum As Integer, tText As String
        ' Corners are swapped per axis so that area1 holds the smaller number, and "B5:A2" yields
        ' rows 2 and 5 and columns 1 and 2. A zero end means no end was given, and it is never
        ' swapped in.
        If area2.r < area1.r And area2.r > 0 Then
            '对调值
            tNum = area1.r : area1.r = area2.r : area2.r = tNum
            tText = area1.rtext : area1.rtext = area2.rtext : area2.rtext = tText
        End If
        If area2.c < area1.c And area2.c > 0 Then
            tNum = area1.c : area1.c = area2.c : area2.c = tNum
            tText = area1.ctext : area1.ctext = area2.ctext : area2.ctext = tText
        End If
        areaBound = True
        Exit Function
errProc:
        errMsg = Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' True when s starts with "R", contains "C", and the text between them is empty, begins with a
    ''' digit or begins with "[". "R2C3" and "RC[1]" pass, while "R2" fails for lack of a C.
    ''' </summary>
    Private Function isR1C1(ByVal s As String) As Boolean
        isR1C1 = False
        If Left(s, 1) <> "R" Then Exit Function
        Dim i As Integer = InStr(s, "C")
        If i = 0 Then Exit Function
        Dim rPart As String = Mid(s, 2, i - 2)
        isR1C1 = (rPart = "" Or rPart Like "#*" Or rPart Like "[[]*")
    End Function

    ''' <summary>
    ''' Splits an R1C1 reference at its first C and converts each part through getRCNo against the
    ''' base r,c. For example, "R[-1]C3" with r=5 gives row 4, column 3, rtext "-1" and ctext "3".
    ''' Empty text returns False.
    ''' </summary>
    Private Function CellParse(ByVal s As String, ByVal r As Integer, ByVal c As Integer, ByRef Area As tArea, Optional ByRef errMsg As String = "") As Boolean
        On Error GoTo errProc
        CellParse = False
        s = Trim(s)
        If s = "" Then Exit Function '空为满行满列
        Dim i As Integer
        Dim rtext As String = ""
        Dim ctext As String = ""
        If UCase(Left(s, 1)) <> "R" Then Exit Function
        i = InStr(s, "C")
        If i = 0 Then Exit Function
        rtext = Left(s, i - 1)
        ctext = Mid(s, i)
        '
        Dim rText1 As String, cText1 As String
        rText1 = Mid(rtext, 2)
        cText1 = Mid(ctext, 2)
        '
        If getRCNo(rText1, r, TryCast(m_oXl.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).EntireColumn.Rows.Count) = False Then Exit Function
        If getRCNo(cText1, c, TryCast(m_oXl.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).EntireRow.Columns.Count) = False Then Exit Function
        '
        Area.rtext = rText1
        Area.ctext = cText1
        Area.r = r
        Area.c = c
        CellParse = True
        Exit Function
errProc:
        CellParse = False
        errMsg = Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Converts one R1C1 part and rewrites s to its stored text. Empty text means offset zero: s
    ''' becomes "0" and rc is unchanged. "[n]" adds n to the base rc, requires a result in
    ''' 1..maxNum, and prefixes positive offsets with "+", so "[2]" with rc=5 gives rc 7 and s "+2".
    ''' A plain whole number is taken as absolute within 1..maxNum.
    ''' </summary>
    Private Function getRCNo(ByRef s As String, ByRef rc As Integer, ByVal maxNum As Integer) As Boolean
        getRCNo = False

        If Trim(s) = "" Then
            s = 0
        ElseIf Left(s, 1) = "[" And Right(s, 1) = "]" Then
            s = Mid(s, 2, Len(s) - 2)
            If Not IsNumeric(s) Then GoTo ExitL0
            rc = CDbl(s) + rc
            If rc < 1 Or rc > maxNum Then GoTo ExitL0
            If CDbl(s) > 0 Then s = "+" & s
        Else
            If Not IsNumeric(s) Then GoTo ExitL0
            If InStr(s, ".") <> 0 Then GoTo ExitL0
            If CLng(s) < 1 Or CLng(s) > maxNum Then GoTo ExitL0
            rc = CInt(s)
        End If

        getRCNo = True
ExitL0:
    End Function

    ''' <summary>
    ''' Parses an A1 reference, where the letters before the first digit are the column and the rest
    ''' is the row. A leading $ makes the column absolute, and any later $ makes the row absolute.
    ''' Relative parts are stored as offsets from the base r,c.
    ''' </summary>
    Private Function CellParseRng(ByVal CellAddr As String, ByVal r As Integer, ByVal c As Integer, ByRef Area As tArea, Optional ByRef errMsg As String = "", Optional ByVal displaceR As Integer = 0, Optional ByVal displaceC As Integer = 0) As Boolean
        On Error GoTo errProc
        CellParseRng = False


        Dim s As String, s1 As String, ColA As String, i As Integer
        Dim IsAbsColA As Boolean, IsAbsRow As Boolean
        Dim displaceRow As Integer
        '
        '允许格式: [$]XX[$]Num or RNum C XX
        s = CellAddr
        IsAbsRow = False
        IsAbsColA = False
        If Left(s, 1) = "$" Then
            IsAbsColA = True
            s = Mid(s, 2)
        End If
        If InStr(s, "$") > 0 Then
            IsAbsRow = True
            s = Replace(CellAddr, "$", "")
        End If
        '
        Dim n As Integer
        n = Len(s)
        If n = 0 Then Exit Function
        ColA = ""
        Dim num As String
        num = ""
        For i = 1 To n
            s1 = Mid(s, i, 1)
            If IsNumeric(s1) Then
                num = Mid(s, i)
                Exit For
            Else
                ColA = ColA & s1
            End If
        Next i
        displaceRow = 0
        If Trim(num) = "" Then Exit Function
        If IsNumeric(num) = False Then Exit Function
        If InStr(num, ".") <> 0 Then Exit Function
        If CLng(num) < 1 Or CLng(num) > TryCast(m_oXl.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).EntireColumn.Rows.Count Then Exit Function
        displaceRow = CLng(num)
        If displaceRow > TryCast(m_oXl.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).EntireColumn.Rows.Count Then Exit Function

        Dim displaceCol1 As Integer
        displaceCol1 = ColInterpreter(ColA, errMsg)
        If displaceCol1 <= 0 Or displaceCol1 > TryCast(m_oXl.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).EntireRow.Columns.Count Then Exit Function
        ' The displacement is applied only to relative parts and only when the result stays at
        ' least 1; otherwise the original position is kept.
        If Not IsAbsColA And displaceC <> 0 And displaceCol1 + displaceC > 0 Then
            displaceCol1 = displaceCol1 + displaceC
        End If
        If Not IsAbsRow And displaceR <> 0 And displaceRow + displaceR > 0 Then
            displaceRow = displaceRow + displaceR
        End If

        If IsAbsRow Then
            Area.rtext = displaceRow
        Else
            ' With base row 5, row 3 gives "-2" and row 8 gives "+3", because the subtraction
            ' binds before the concatenation.
            If displaceRow = r Then
                Area.rtext = "0"
            ElseIf displaceRow < r Then
                Area.rtext = "-" & (r - displaceRow)
            ElseIf displaceRow > r Then
                Area.rtext = "+" & displaceRow - r
            End If
        End If

        If IsAbsColA Then
            Area.ctext = displaceCol1
        Else
            If displaceCol1 = c Then
                Area.ctext = "0"
            ElseIf displaceCol1 < c Then
                Area.ctext = "-" & (c - displaceCol1)
            ElseIf displaceCol1 > c Then
                Area.ctext = "+" & displaceCol1 - c
            End If
        End If
        '
        Area.r = displaceRow
        Area.c = displaceCol1
        CellParseRng = True
        Exit Function
errProc:
        CellParseRng = False
        errMsg = Err.Description
        Exit Function
    End Function


    ''' <summary>
    ''' Returns the column number for letters read in base 26 with A=1, so "AB" is 1*26+2=28. Empty
    ''' text gives 0, and digits are returned as their number. On a 256-column sheet, more than two
    ''' letters append a resource message and return -1.
    ''' </summary>
    Private Function ColInterpreter(ByVal ColA As String, Optional ByRef errMsg As String = "") As Integer
        On Error GoTo errProc
        ColInterpreter = -1
        Dim Ct As String
        Dim i As Integer, N As Integer, m As Long, colNum As Integer
        Dim tmpColA As String
        tmpColA = UCase(Replace(ColA, "$", ""))
        If Trim(tmpColA) = "" Then
            ColInterpreter = 0
            Exit Function
        End If
        If IsNumeric(tmpColA) Then
            ColInterpreter = CLng(tmpColA)
            Exit Function
        End If
        '
        N = Len(tmpColA)
        If N > 2 And TryCast(m_oXl.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).EntireRow.Columns.Count = 256 Then
            colNum = -1
            errMsg = errMsg & Replace(ResourceExternal.LoadResString("R31102"), "@", tmpColA)
            Exit Function
        End If
        m = 0
        For i = 1 To N
            Ct = Mid(tmpColA, i, 1)
            m = m * 26 + (Asc(Ct) - Asc("A") + 1)
        Next
        ColInterpreter = m
        Exit Function
errProc:
        errMsg = Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' For each reference node under PasNode, parses its spec against base r,c and appends a pc
    ''' element to rcNode with sheet, bounds and id. Nodes that fail to parse are skipped, and a
    ''' runtime error stops the loop and appends its message to errMsg.
    ''' </summary>
    Private Sub fs_insertPc(ByVal PasNode As Xml.XmlElement, ByVal rcNode As Xml.XmlElement, ByVal r As Integer, ByVal c As Integer, ByRef errMsg As String)
        On Error GoTo errProc
        moXML = PasNode.OwnerDocument
        '
        Dim r1 As Integer, c1 As Integer
        Dim r2 As Integer, c2 As Integer
        Dim Area1 As tArea, Area2 As tArea
        Dim oE As Xml.XmlElement
        '
        Dim oNo As Xml.XmlElement, sh As Integer
        Dim spec As String, id As String
        For Each oNo In PasNode.ChildNodes
            sh = oNo.GetAttribute("sh")
            spec = oNo.InnerText
            ' Drops the first and last characters that enclose the spec text.
            spec = Mid(spec, 2, Len(spec) - 2)
            id = oNo.GetAttribute("i")
            If areaBound(spec, r, c, Area1, Area2, errMsg) Then
                r1 = Area1.r
                ' A missing end corner is zero, so taking the larger value makes a single cell end
                ' where it starts.
                r2 = IIf(Area1.r < Area2.r, Area2.r, Area1.r)
                c1 = Area1.c
                c2 = IIf(Area1.c < Area2.c, Area2.c, Area1.c)
                oE = moXML.CreateElement("pc")
                rcNode.AppendChild(oE)
                With oE
                    .SetAttribute("sh", CStr(sh))
                    .SetAttribute("r1", CStr(r1))
                    .SetAttribute("c1", CStr(c1))
                    .SetAttribute("r2", CStr(r2))
                    .SetAttribute("c2", CStr(c2))
                    .SetAttribute("i", id)
                End With
            End If
        Next
ExitL0:
        oE = Nothing
        oNo = Nothing
        Exit Sub
errProc:
        errMsg = errMsg & "fs_insertPc error :" & Err.Description & vbNewLine
        Resume ExitL0
    End Sub

    ''' <summary>
    ''' Builds an XPath string literal. It uses single quotes when the value has none, double quotes
    ''' when it has no double quote, and otherwise a concat of pieces, so a'b"c becomes
    ''' concat('a',"'",'b"c').
    ''' </summary>
    Private Function xpathLiteral(ByVal v As String) As String
        If InStr(v, "'") = 0 Then Return "'" & v & "'"
        If InStr(v, """") = 0 Then Return """" & v & """"
        Return "concat('" & Replace(v, "'", "',""'"",'") & "')"
    End Function

    ''' <summary>
    ''' Loads s into the shared moXML, replacing its content. Returns the i attribute of the root's
    ''' sh child whose n equals sheetName, or an empty string when none matches or loading fails.
    ''' </summary>
    Public Function f_currentSheet(ByVal sheetName As String, ByVal s As String, Optional ByRef errMsg As String = "") As String
        f_currentSheet = ""
        On Error GoTo errProc
        moXML.LoadXml(s)
        Dim oRoot As Xml.XmlElement, oSheet As Xml.XmlElement
        oRoot = moXML.DocumentElement
        ' The name is quoted so that any apostrophe or double quote in it stays part of the value.
        oSheet = oRoot.SelectSingleNode("sh[@n=" & xpathLiteral(sheetName) & "]")
        If oSheet Is Nothing Then

        Else
            f_currentSheet = oSheet.GetAttribute("i")
        End If
ExitL0:
        oSheet = Nothing
        oRoot = Nothing
        Exit Function
errProc:
        errMsg = errMsg & "sheet error :" & Err.Description & vbNewLine
        Resume ExitL0
    End Function


    ''' <summary>
    ''' Finds the first f element under oTs's t children on the given sheet whose r1..r2 and c1..c2
    ''' ranges contain the cell. Its id goes into fldId, and its parent's s attribute goes into
    ''' tStyle. fldId stays 0 when oTs is Nothing or no field matches, and the result is False only
    ''' on a runtime error.
    ''' </summary>
    Private Function CellInFld(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByRef fldId As Integer, Optional ByRef tStyle As Integer = 0, Optional ByRef oTs As Xml.XmlElement = Nothing, Optional ByRef errNum As Integer = 0, Optional ByRef errMsg As String = "") As Boolean
        CellInFld = True
        fldId = 0
        On Error GoTo errProc
        Dim oE As Xml.XmlElement
        If oTs Is Nothing Then

        Else
            oE = oTs.SelectSingleNode("t/f[./@sh=" & sheetId & " and ./@r1<=" & r1 & " and ./@r2>=" & r1 _
                & " and ./@c1<=" & c1 & " and ./@c2>=" & c1 & "]")
            If oE Is Nothing Then GoTo ExitL0
            fldId = oE.GetAttribute("i")
            tStyle = oE.ParentNode.Attributes.GetNamedItem("s").Value
        End If
ExitL0:
        oE = Nothing
        Exit Function
errProc:
        CellInFld = False
        errNum = Err.Number
        errMsg = Err.Description
        Resume ExitL0
    End Function

    ''' <summary>
    ''' Converts a color integer whose low byte is red into HTML #RRGGBB by padding the hex to six
    ''' digits and reversing the byte pairs. For example, 255 becomes "0000FF" and then "#FF0000".
    ''' </summary>
    Public Function getHTMLColor(ByVal lngColor As Integer) As String
        Dim s As String
        s = Hex(lngColor)
        If Len(s) < 6 Then
            s = New String("0"c, 6 - Len(s)) & s
        End If
        getHTMLColor = "#" & Right(s, 2) & Mid(s, 3, 2) & Left(s, 2)
    End Function



End Module
