' Converts between spreadsheet cell addresses in text and numeric row/column positions, in both A1
' style (letters plus row, with optional $) and R1C1 style (absolute numbers or bracketed
' offsets). XlFunc's shared functions build on each other: CellInterpreter and CellParseRng split
' A1 text and resolve the letters through ColInterpreter, and ColCombiner does the reverse for
' output. RngBound, rngParse and CrossRng split a range at its colon and normalise its corners.
' areaBound chooses per cell between CellParse (R1C1, via getRCNo) and CellParseRng (A1), filling
' tArea values. The row and column limits are shared fields that every validator reads, so setting
' MaxRow or MaxCol changes every later parse.
Imports System.Runtime.InteropServices
Imports CDBAccess3
Imports Ocx11Ctrls
Imports ESDm
Imports ADODB
Partial Friend Class XlCaseBook
    Inherits XlBook





    Private Structure CESType_FillProp
        Public rtId As String
        Public fldsHasAuth As String
        Public fldsHasAutoIdBefsave As String
        Public IndexSpec As String
        Public fldIdsHasAutoIdBeforeSave As String
        Public fldsHasBarcodeBefSave As String
        Public tId As Int32
        Public fldsBase64 As String
    End Structure
End Class

Friend Class XlFunc
    ''' <summary>
    ''' Upper bounds used by the parsers below: rows are checked against cstMaxRow in
    ''' CellInterpreter, rcParse, CellParse and CellParseRng, and columns against cstMaxCol in
    ''' rcParse, CellParse and CellParseRng. ColInterpreter also reads cstMaxCol, as a switch for
    ''' its three-letter check.
    ''' </summary>
    Private Shared cstMaxRow As Integer = 1048576
    Private Shared cstMaxCol As Integer = 65535

    ''' <summary>
    ''' Write-only setters that replace the shared limits for all later calls. Setting MaxCol to 256
    ''' makes ColInterpreter reject column names longer than two letters.
    ''' </summary>
    Public Shared WriteOnly Property MaxRow As Integer
        Set(value As Integer)
            cstMaxRow = value
        End Set
    End Property
    Public Shared WriteOnly Property MaxCol As Integer
        Set(value As Integer)
            cstMaxCol = value
        End Set
    End Property
    ''' <summary>
    ''' Splits an A1 address into row rn and column cn and returns True on success. For example,
    ''' "$B$12" becomes "B12", which splits into the letters "B" and the digits "12", giving rn=12
    ''' and cn=2. On failure it returns False with errMsg set.
    ''' </summary>
    Public Shared Function CellInterpreter(ByVal CellAddr As String, ByRef rn As Integer, ByRef cn As Integer, Optional ByRef errMsg As String = "") As Boolean
        Dim ch As String
        Dim i As Integer, l As Integer
        Dim sRng As String
        Dim sCols As String, sRn As String

        Try
            ' All $ signs are dropped, so absolute and relative forms parse the same way here.
            sRng = Replace(CellAddr, "$", "")
            l = Len(sRng)
            If l = 0 Then
                errMsg = errMsg & ErrorControl.GetErrMsg(ResourceControl.LoadResString("R31101", "单元或区域地址 @ 无效。"), CellAddr)
                Return False
            End If
            sCols = ""
            sRn = ""
            ' Everything before the first digit counts as the column part, and everything from
            ' that digit on counts as the row part. "AB7" gives "AB" and "7". "7" alone gives an
            ' empty column part, which later makes ColInterpreter return 0 and the call fail.
            For i = 1 To l
                ch = Mid(sRng, i, 1)
                If IsNumeric(ch) Then
                    sRn = Mid(sRng, i)
                    Exit For
                Else
                    sCols = sCols & ch
                End If
            Next i

            ' rn is reset before validation, so a row error leaves it at 0.
            rn = 0
            ' A blank row part, a non-numeric tail such as "7X", or a decimal such as "7.5" are
            ' all rejected with R31103, which replaces any earlier errMsg text.
            If Trim(sRn) = "" OrElse Not IsNumeric(sRn) OrElse InStr(sRn, ".") <> 0 Then
                errMsg = ResourceControl.LoadResString("R31103", "行号错误")
                Return False
            End If
            ' The row must be in 1..cstMaxRow. A row too large for Integer makes CInt throw, which
            ' the Catch turns into a False result.
            If CInt(sRn) < 1 Or CInt(sRn) > cstMaxRow Then
                errMsg = ErrorControl.GetErrMsg(ResourceControl.LoadResString("R31104"), "1~" & cstMaxRow)
                Return False
            Else
                rn = CInt(sRn)
            End If

            ' Only a positive column is required here. The column upper limit is checked in
            ' CellParseRng and rcParse, not in this function.
            cn = ColInterpreter(sCols, errMsg)
            If cn <= 0 Then
                If errMsg = "" Then errMsg = ResourceControl.LoadResString("R31105")
                Return False
            End If

            CellInterpreter = True
        Catch ex As Exception
            errMsg = ex.Message
            GoTo ProcError
        End Try
        Exit Function

ProcError:
        CellInterpreter = False
    End Function


    ''' <summary>
    ''' Converts column letters to a 1-based number in bijective base 26, where A=1 and Z=26. For
    ''' example, "AB" gives 1*26+2=28. It returns 0 for blank input and -1 on error.
    ''' </summary>
    Public Shared Function ColInterpreter(ByVal ColA As String, Optional ByRef errMsg As String = "") As Integer
        Dim ch As String
        Dim i As Integer, j As Integer, l As Integer
        Dim sCols As String
        Dim iCol As Integer
        Try
            sCols = UCase(Replace(ColA, "$", ""))
            ' A blank name returns 0 without setting errMsg. Callers that test for a result <= 0
            ' then fail, and CellInterpreter then supplies R31105.
            If Trim(sCols) = "" Then ColInterpreter = 0 : Exit Function
            ' A numeric column such as "27" is taken as the number itself, without the letter
            ' conversion or any range check.
            If IsNumeric(sCols) Then ColInterpreter = CInt(sCols) : Exit Function

            l = Len(sCols)
            ' The three-letter check applies only when the column limit equals 256. Under the
            ' default limit of 65535, names of any length reach the loop.
            If l > 2 AndAlso cstMaxCol = 256 Then
                errMsg = errMsg & ErrorControl.GetErrMsg(ResourceControl.LoadResString("R31102"), sCols)
                ColInterpreter = -1 : Exit Function
            End If

            iCol = 0
            For j = 1 To l
                ch = Mid(sCols, j, 1)
                ' AscW(ch)-64 maps A..Z to 1..26, since the name was uppercased first. Each step
                ' shifts the previous value one base-26 place.
                i = AscW(ch) - 65 + 1
                iCol = iCol * 26 + i
            Next j
            ColInterpreter = iCol
        Catch ex As Exception
            errMsg = ex.Message
            ColInterpreter = -1
        End Try
    End Function

    ''' <summary>
    ''' Inverse of ColInterpreter for Col &gt;= 1. For 28, ch=2 and j=(28-2)\26=1, giving "B" and
    ''' then "A", so the result is "AB".
    ''' </summary>
    Public Shared Function ColCombiner(ByVal Col As Integer) As String
        Dim CA As String = ""
        Dim ch As Integer
        Dim CC As Integer = 65
        Dim i As Integer
        Dim j As Integer

        i = Col
        j = i
        Do While j > 26
            ch = j Mod 26
            ' A remainder of 0 stands for Z, not a zero digit. For 52, ch becomes 26,
            ' j=(52-26)\26=1, and the result is "AZ". Plain base 26 would give the wrong letters
            ' here.
            If ch = 0 Then ch = 26
            j = (j - ch) \ 26
            CA = ChrW(CC + ch - 1) & CA
        Loop
        ' The last quotient, now 1..26, becomes the leading letter.
        CA = ChrW(CC + j - 1) & CA

        ColCombiner = CA
    End Function

    ''' <summary>
    ''' Builds an A1 address with the column letters first, so (12,2) gives "B12".
    ''' </summary>
    Public Shared Function CellCombiner(ByVal rn As Integer, ByVal cn As Integer) As String
        CellCombiner = ColCombiner(cn) & CStr(rn)
    End Function

    ''' <summary>
    ''' Parses "X:Y", or a single cell used as both corners, into its bounds. Each end goes through
    ''' CellInterpreter, and errMsg is shared by both calls.
    ''' </summary>
    Public Shared Function RngBound(ByVal rng As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer, Optional ByRef errMsg As String = "") As Boolean
        Dim c1s As String = "", c2s As String = ""
        Dim ip As Integer, k As Integer
        Try
            ip = InStr(rng, ":")
            If ip = 0 Then
                c1s = rng
                c2s = c1s
            Else
                c1s = Mid(rng, 1, ip - 1)
                c2s = Mid(rng, ip + 1)
            End If

            If CellInterpreter(c1s, r1, c1, errMsg) = False Then
                RngBound = False
                Exit Function
            End If
            If CellInterpreter(c2s, r2, c2, errMsg) = False Then
                RngBound = False
                Exit Function
            End If

            If r1 > r2 Then           ' 保证左上角r1,c1是左上角;右下角为r2,c2
                k = r1
                r1 = r2
                r2 = k
            End If
            ' Rows and columns are sorted separately, so "A5:C2" gives r1=2, c1=1, r2=5, c2=3, the
            ' same as "A2:C5".
            If c1 > c2 Then
                k = c1
                c1 = c2
                c2 = k
            End If

            RngBound = True
        Catch ex As Exception
            errMsg = ex.Message
            RngBound = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the two A1 ranges share at least one cell, with both bounds inclusive.
    ''' Each range is split and normalised the same way RngBound does it.
    ''' </summary>
    Public Shared Function CrossRng(ByVal Rng1 As String, ByVal Rng2 As String, Optional ByRef errMsg As String = "") As Boolean
        'rng1欲检查的区域，是行索引表、列索引表所在区域；Rng2是公式arVridx等所在区域
        'rng2不能含有多个区域
        Dim BR1 As Integer, BC1 As Integer
        Dim BR2 As Integer, BC2 As Integer
        Dim CR1 As Integer, CC1 As Integer
        Dim CR2 As Integer, CC2 As Integer
        Dim k As Integer
        Dim CR1s As String = "", CR2s As String = ""
        Dim ip As Integer
        Dim ret As Boolean = False

        ip = InStr(Rng1, ":")
        If ip = 0 Then
            CR1s = Rng1
            CR2s = CR1s
        Else
            CR1s = Mid(Rng1, 1, ip - 1)
            CR2s = Mid(Rng1, ip + 1)
        End If
        ' Any parse failure, in either range, returns True. Callers therefore treat an unreadable
        ' address the same as an overlap, with the reason in errMsg.
        If CellInterpreter(CR1s, CR1, CC1, errMsg) = False Then
            CrossRng = True
            Exit Function
        End If
        If CellInterpreter(CR2s, CR2, CC2, errMsg) = False Then
            CrossRng = True
            Exit Function
        End If

        If CR1 > CR2 Then
            k = CR1             ' 保证左上角r1，c1是左上角;右下角为r2,c2
            CR1 = CR2
            CR2 = k
        End If
        If CC1 > CC2 Then
            k = CC1
            CC1 = CC2
            CC2 = k
        End If

        ip = InStr(Rng2, ":")
        If ip = 0 Then
            CR1s = Rng2
            CR2s = CR1s
        Else
            CR1s = Mid(Rng2, 1, ip - 1)
            CR2s = Mid(Rng2, ip + 1)
        End If

        If CellInterpreter(CR1s, BR1, BC1, errMsg) = False Then
            CrossRng = True
            Exit Function
        End If
        If CellInterpreter(CR2s, BR2, BC2, errMsg) = False Then
            CrossRng = True
            Exit Function
        End If

        If BR1 > BR2 Then
            k = BR1
            BR1 = BR2
            BR2 = k
        End If
        If BC1 > BC2 Then
            k = BC1
            BC1 = BC2
            BC2 = k
        End If

        ' Two rectangles overlap when each starts no later than the other ends, on both axes.
        ' "A1:C3" against "C3:D4" gives True, since they share C3. "A1:B2" against "C3" gives
        ' BC1=3 > CC2=2, so the result is False.
        If BR2 >= CR1 And BR1 <= CR2 And BC2 >= CC1 And BC1 <= CC2 Then
            ret = True
        Else
            ret = False
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Parses an absolute R1C1 cell such as "R12C3" into rn=12 and cn=3. Bracketed offsets such as
    ''' "R[1]C2" fail the numeric checks.
    ''' </summary>
    Public Shared Function rcParse(ByVal s As String, ByRef rn As Integer, ByRef cn As Integer, Optional ByRef errMsg As String = "") As Boolean
        Dim i As Integer
        Dim rs As String = ""
        Dim cs As String = ""
        Try
            s = Trim(s)
            If s = "" Then rcParse = False : Exit Function

            rs = ""
            cs = ""

            ' The leading R is accepted in either case. The text is split at the first C, so
            ' "R12C3" gives "R12" and "C3".
            If UCase(Left(s, 1)) <> "R" Then  ' 等价:      c1r  or   [r] 
                rcParse = False
                Exit Function
            Else
                i = InStr(s, "C")
                If i = 0 Then
                    rcParse = False
                    Exit Function
                End If
                rs = Left(s, i - 1)
                cs = Mid(s, i)
            End If

            Dim rst As String
            Dim cst As String
            ' Strips the R and the C letters, then requires whole numbers within 1..cstMaxRow and
            ' 1..cstMaxCol. Validation failures return False without touching errMsg.
            rst = Mid(rs, 2)
            cst = Mid(cs, 2)
            If Not IsNumeric(rst) Then
                rcParse = False
                Exit Function
            End If
            If InStr(rst, ".") <> 0 Then
                rcParse = False
                Exit Function
            End If
            If CInt(rst) < 1 Or CInt(rst) > cstMaxRow Then
                rcParse = False
                Exit Function
            End If
            If Not IsNumeric(cst) Then
                rcParse = False
                Exit Function
            End If
            If InStr(cst, ".") <> 0 Then
                rcParse = False
                Exit Function
            End If
            If CInt(cst) < 1 Or CInt(cst) > cstMaxCol Then
                rcParse = False
                Exit Function
            End If

            ' rn and cn are assigned only after every check passes, so callers keep their old
            ' values on failure.
            rn = CInt(rst)
            cn = CInt(cst)
            rcParse = True
        Catch ex As Exception
            errMsg = ex.Message
            rcParse = False
        End Try
    End Function

    ''' <summary>
    ''' Range counterpart of rcParse. "R5C3:R2C1" gives r1=2, c1=1, r2=5, c2=3 after the two ends
    ''' are sorted axis by axis.
    ''' </summary>
    Public Shared Function rngParse(ByVal rng As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer, Optional ByRef errMsg As String = "") As Boolean
        Dim AddrStartCell As String = "", addrEndCell As String = ""
        Dim ipColon As Integer
        Dim k As Integer
        Try
            ipColon = InStr(rng, ":")         ' Range(AddrStartCell:addrEndCell)
            If ipColon = 0 Then
                AddrStartCell = rng
                addrEndCell = AddrStartCell
            Else
                AddrStartCell = Mid(rng, 1, ipColon - 1)
                addrEndCell = Mid(rng, ipColon + 1)
            End If

            If rcParse(AddrStartCell, r1, c1, errMsg) = False Then
                rngParse = False
                Exit Function
            End If
            If rcParse(addrEndCell, r2, c2, errMsg) = False Then
                rngParse = False
                Exit Function
            End If

            If r1 > r2 Then           ' 保证左上角r1,c1是左上角;右下角为r2,c2
                k = r1
                r1 = r2
                r2 = k
            End If
            If c1 > c2 Then
                k = c1
                c1 = c2
                c2 = k
            End If

            rngParse = True
        Catch ex As Exception
            errMsg = ex.Message
            rngParse = False
        End Try
    End Function


    ''' <summary>
    ''' Resolves one R1C1 component s against the current position rc. It rewrites s into the text
    ''' form that tArea keeps: "0" for no offset, "+n" or "-n" for an offset, or plain digits for an
    ''' absolute index.
    ''' </summary>
    Public Shared Function getRCNo(ByRef s As String, ByRef rc As Integer, ByVal maxNum As Integer) As Boolean
        ' An empty component, as in "R[1]C", means the current position. rc is left unchanged and
        ' s becomes "0".
        If Trim(s) = "" Then
            s = CStr(0)
        ElseIf (Left(s, 1) = "[") And (Right(s, 1) = "]") Then
            s = Mid(s, 2, Len(s) - 2)
            If Not IsNumeric(s) Then
                Return False
            End If
            rc = CInt(CDbl(s) + rc)
            If CDbl(s) > 0 Then
                s = "+" & s
            End If
        Else
            ' An absolute component must be a whole number in 1..maxNum. It replaces rc, and s
            ' keeps its digits unchanged.
            If Not IsNumeric(s) Then
                Return False
            End If
            If InStr(s, ".") <> 0 Then
                Return False
            End If
            If CInt(s) < 1 Or CInt(s) > maxNum Then
                Return False
            End If
            rc = CInt(s)
        End If
        getRCNo = True
    End Function

    ''' <summary>
    ''' One resolved cell: r and c are absolute positions, while rtext and ctext carry the
    ''' getRCNo-style text ("0", a signed offset, or an absolute number).
    ''' </summary>
    Public Structure tArea
        Public r As Integer
        Public c As Integer
        Public rtext As String
        Public ctext As String
    End Structure

    ''' <summary>
    ''' Parses an area spec of one cell or two cells joined by a colon, relative to the base cell
    ''' (r, c). Parts that start with an uppercase R go to CellParse, and all other parts go to
    ''' CellParseRng as A1 text.
    ''' </summary>
    Public Shared Function areaBound(ByVal spec As String, ByVal r As Integer, ByVal c As Integer, ByRef area1 As tArea, ByRef area2 As tArea, Optional ByRef errMsg As String = "",
                                      Optional ByVal displaceR As Int32 = 0, Optional ByVal displaceC As Int32 = 0) As Boolean
        Dim spec1 As String, spec2 As String, ip As Integer
        Dim areaT As tArea
        Try
            ' Both outputs start zeroed, so a spec with no colon leaves area2 with r=0 and c=0.
            areaBound = False
            area1.rtext = ""
            area1.ctext = ""
            area1.r = 0
            area1.c = 0
            area2 = area1
            ip = InStr(spec, ":")
            If ip = 0 Then
                spec1 = spec
                spec2 = ""
            Else
                spec1 = Mid(spec, 1, ip - 1)
                spec2 = Mid(spec, ip + 1)
            End If

            If spec1 <> "" Then
                If Left(spec1, 1) = "R" Then
                    If Not CellParse(spec1, r, c, area1, errMsg) Then areaBound = False : Exit Function
                Else
                    If Not CellParseRng(spec1, r, c, area1, errMsg, displaceR, displaceC) Then areaBound = False : Exit Function
                End If
            End If
            If spec2 <> "" Then
                If Left(spec2, 1) = "R" Then
                    If Not CellParse(spec2, r, c, area2, errMsg) Then areaBound = False : Exit Function
                Else
                    If Not CellParseRng(spec2, r, c, area2, errMsg) Then areaBound = False : Exit Function
                End If
            End If
            ' If the second cell lies above or left of the first, the two are swapped as whole
            ' tArea values, not axis by axis. The > 0 tests stop an empty area2 from being swapped
            ' in.
            If (area2.r < area1.r And area2.r > 0) Or (area2.c < area1.c And area2.c > 0) Then
                areaT = area1 : area1 = area2 : area2 = areaT
            End If
            areaBound = True
        Catch ex As Exception
            errMsg = ex.Message
            areaBound = False
        End Try
    End Function

    ''' <summary>
    ''' Parses an R1C1 cell that may mix absolute and relative parts. r and c are passed ByVal as
    ''' the base position, so the caller's values do not change. For example, with base (10,4),
    ''' "R[-2]C" gives r=8, c=4, rtext="-2" and ctext="0".
    ''' </summary>
    Public Shared Function CellParse(ByVal s As String, ByVal r As Integer, ByVal c As Integer, ByRef Area As tArea, Optional ByRef errMsg As String = "") As Boolean
        Dim i As Integer
        Dim rs As String = ""
        Dim cs As String = ""
        Dim rt As String, ct As String
        Try
            ' The leading R may be either case. The text splits at the first C, and each side
            ' without its letter is resolved by getRCNo.
            s = Trim(s)
            If s = "" Then CellParse = False : Exit Function
            rs = ""
            cs = ""
            If UCase(Left(s, 1)) <> "R" Then  ' 等价:      c1r  or   [r] 
                CellParse = False
                Exit Function
            Else
                i = InStr(s, "C")
                If i = 0 Then
                    CellParse = False
                    Exit Function
                End If
                rs = Left(s, i - 1)
                cs = Mid(s, i)
            End If
            rt = Mid(rs, 2)
            ct = Mid(cs, 2)
            If Not getRCNo(rt, r, cstMaxRow) Then CellParse = False : Exit Function
            If Not getRCNo(ct, c, cstMaxCol) Then CellParse = False : Exit Function
            ' Area is written only after both components resolve, so a failed parse leaves the
            ' caller's tArea as it was.
            Area.rtext = rt
            Area.ctext = ct
            Area.r = r
            Area.c = c
            CellParse = True
        Catch ex As Exception
            errMsg = ex.Message
            CellParse = False
        End Try
    End Function

    ''' <summary>
    ''' Parses an A1 cell into a tArea relative to the base (r, c). For example, with base (10,4),
    ''' "B12" gives r=12, c=2, rtext="+2" and ctext="-2", while "$B12" gives ctext="2".
    ''' </summary>
    Public Shared Function CellParseRng(ByVal CellAddr As String, ByVal r As Integer, ByVal c As Integer, ByRef Area As tArea, Optional ByRef errMsg As String = "",
                                        Optional ByVal displaceR As Int32 = 0, Optional ByVal displaceC As Int32 = 0) As Boolean
        Dim ch As String
        Dim CR As Integer, RN As Integer, l As Integer
        Dim sRng As String
        Dim sCols As String, sRn As String
        Dim isAbsCol As Boolean = False
        Dim isAbsRow As Boolean = False
        Try
            sRng = CellAddr

            ' A leading $ marks the column as absolute. Any other $ marks the row as absolute, and
            ' then every $ is removed from the original text. "$B$3", "B$3" and "$B3" all reduce
            ' to "B3".
            If Left(sRng, 1) = "$" Then
                isAbsCol = True
                sRng = Mid(sRng, 2)
            End If
            If InStr(sRng, "$") > 0 Then
                isAbsRow = True
                sRng = Replace(CellAddr, "$", "")
            End If
            l = Len(sRng)
            If l = 0 Then CellParseRng = False : Exit Function
            sCols = ""
            sRn = ""
            ' Letters before the first digit form the column, and the rest forms the row. Both
            ' must be positive and within the shared limits.
            For RN = 1 To l
                ch = Mid(sRng, RN, 1)
                If IsNumeric(ch) Then
                    sRn = Mid(sRng, RN)
                    Exit For
                Else
                    sCols = sCols & ch
                End If
            Next RN

            CR = 0
            If Trim(sRn) = "" Then CellParseRng = False : Exit Function
            If Not IsNumeric(sRn) Then CellParseRng = False : Exit Function
            If InStr(sRn, ".") <> 0 Then CellParseRng = False : Exit Function
            If CInt(sRn) < 1 Or CInt(sRn) > cstMaxRow Then CellParseRng = False : Exit Function
            CR = CInt(sRn)
            If CR > cstMaxRow Then CellParseRng = False : Exit Function

            l = ColInterpreter(sCols, errMsg)
            If l <= 0 Or l > cstMaxCol Then CellParseRng = False : Exit Function

            ' Shifts apply only to relative parts, and only when the result stays above 0. For
            ' example, "B3" with displaceR=-5 would give -2, so the row stays 3.
            If Not isAbsCol And displaceC <> 0 And l + displaceC > 0 Then
                l = l + displaceC
            End If
            If Not isAbsRow And displaceR <> 0 And CR + displaceR > 0 Then
                CR = CR + displaceR
            End If

            ' An absolute row is stored as its number. A relative row is stored as its distance
            ' from r. With r=10, row 7 gives "-3", row 12 gives "+2", and row 10 gives "0".
            If isAbsRow Then
                Area.rtext = CR
            Else
                If CR = r Then
                    Area.rtext = "0"
                ElseIf CR < r Then
                    Area.rtext = "-" & r - CR
                ElseIf CR > r Then
                    Area.rtext = "+" & CR - r
                End If
            End If

            ' Columns use the same rule against c. An absolute column is stored as its number, not
            ' its letters.
            If isAbsCol Then
                Area.ctext = l
            Else
                If l = c Then
                    Area.ctext = "0"
                ElseIf l < c Then
                    Area.ctext = "-" & c - l
                ElseIf l > c Then
                    Area.ctext = "+" & l - c
                End If
            End If
            Area.r = CR
            Area.c = l
            CellParseRng = True

        Catch ex As Exception
            errMsg = ex.Message
            CellParseRng = False
        End Try
    End Function

    ''' <summary>
    ''' Builds an A1 address from one or two corners. A single cell is returned when both corners
    ''' are the same or when r2 or c2 is left at 0. (2,1,5,3) gives "A2:C5".
    ''' </summary>
    Public Shared Function RngAddress(ByVal r1 As Integer, ByVal c1 As Integer, Optional ByVal r2 As Integer = 0, Optional ByVal c2 As Integer = 0) As String
        If (r1 = r2 And c1 = c2) Or (r2 = 0) Or (c2 = 0) Then
            RngAddress = CellCombiner(r1, c1)
        Else
            RngAddress = CellCombiner(r1, c1) & ":" & CellCombiner(r2, c2)
        End If
    End Function

    ''' <summary>
    ''' Absolute form of CellCombiner, with both parts pinned: (12,2) gives "$B$12".
    ''' </summary>
    Public Shared Function CellAbsCombiner(ByVal rn As Integer, ByVal cn As Integer) As String
        CellAbsCombiner = "$" & ColCombiner(cn) & "$" & CStr(rn)
    End Function


    ''' <summary>
    ''' Always joins two absolute cells with a colon. Unlike RngAddress, it never collapses to a
    ''' single cell, so both corners should be given.
    ''' </summary>
    Public Shared Function RngAbsAddress(ByVal r1 As Integer, ByVal c1 As Integer, Optional ByVal r2 As Integer = 0, Optional ByVal c2 As Integer = 0) As String
        RngAbsAddress = CellAbsCombiner(r1, c1) & ":" & CellAbsCombiner(r2, c2)
    End Function

End Class
