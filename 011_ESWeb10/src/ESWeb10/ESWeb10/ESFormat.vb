' Formats spreadsheet cell values for display from XML style elements. The constructor stores each
' style element under every id in its comma-separated "flds" attribute. The getValByStyle
' overloads then find a style, either by that id or by the range element under tpRoot that covers
' a sheet, row and column, and pass it to FormatVal. FormatVal picks a path from the style's "t"
' attribute: custom patterns go to GetCustumFormat, which splits an Excel-style pattern into
' tokens and fills each one through GetDateTimePart; dates go to myFormatDateTime; numbers go to
' Number.numberFormat, with myFormatNumber as a fallback. The raw value and its display text
' travel through ByRef sV and sTxt, and m_hFormat is the only state, filled once by the
' constructor.
Imports System.Xml
Imports ESWeb10.Resources

Namespace ESWeb10.ESWeb10
''' -----------------------------------------------------------------------------
''' Project	 : ESWeb10
''' Class	 : ESFormat
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 管理单元格格式，对单元格的取值进行格式化处理
''' </summary>
''' -----------------------------------------------------------------------------
Partial Public Class ESFormat
    ''' <summary>
    ''' Maps each field id taken from a style's "flds" list to that style XmlElement; it is filled
    ''' only in the constructor and read by the lookups afterwards.
    ''' </summary>
    Private m_hFormat As New Hashtable

    ''' <summary>
    ''' 构造式，缓存所有样式的格式串
    ''' </summary>
    Public Sub New(ByVal stsRoot As Xml.XmlElement)
        ' A Nothing root, or one with no children, leaves the map empty, so every later id lookup
        ' misses and values pass through unformatted.
        m_hFormat.Clear()
        If stsRoot Is Nothing = False Then
            Dim i As Integer
            Dim arrFlds() As String
            Dim ele As XmlElement

            If stsRoot.ChildNodes.Count = 0 Then Exit Sub

            For Each ele In stsRoot.ChildNodes
                ' Children without a "flds" attribute are skipped, since GetAttribute returns ""
                ' for a missing attribute.
                If ele.GetAttribute("flds") <> "" Then
                    ' Ids are split on commas only and used exactly as written, so "a, b" yields
                    ' the keys "a" and " b".
                    arrFlds = ele.GetAttribute("flds").Split(",")

                    For i = 0 To arrFlds.Length - 1
                        ' When several styles list the same id, the later child overwrites the
                        ' earlier one, so document order decides which style wins.
                        If m_hFormat.ContainsKey(arrFlds(i).ToString()) Then
                            m_hFormat(arrFlds(i).ToString()) = ele
                        Else
                            m_hFormat.Add(arrFlds(i).ToString(), ele)
                        End If
                    Next i
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' 按格式规则计算
    ''' </summary>
    ''' <param name="sFldId">列标识，格式化字段所在的列</param>
    ''' <param name="sV">原始值</param>
    ''' <param name="sTxt">格式化后的值</param>
    ''' <returns>True:成功，False：没有匹配的列</returns>
    Public Function getValByStyle(ByVal sFldId As String, ByRef sV As String, ByRef sTxt As String) As Boolean
        ' Returns True only when sFldId maps to a style; sTxt starts as a copy of sV, so an
        ' unstyled or unformattable value still shows as the raw text.
        Dim bFormat As Boolean = False
        Dim [oN] As XmlElement = Nothing

        sTxt = sV
        If m_hFormat.ContainsKey(sFldId) Then
            [oN] = CType(m_hFormat(sFldId), XmlElement)
        End If

        If [oN] Is Nothing = False Then
            ' FormatVal may leave sTxt at that copy, for example a percent style on non-numeric
            ' input.
            FormatVal([oN], sV, sTxt)
            bFormat = True
        End If

        If bFormat = False Then

            ' Unstyled numbers in scientific notation are rewritten in both sV and sTxt: "1.23E+2"
            ' has "E" at index 4, CDbl gives 123, and both become "123". A lowercase "e", or an
            ' "E" at index 0, does not take this branch.
            If IsNumeric(sV) AndAlso sV.IndexOf("E") > 0 Then
                sV = Math.Round(CDbl(sV), 15).ToString()
                sTxt = sV
            End If
        End If

        Return bFormat
    End Function

    ''' <summary>
    ''' 获取单元格 Local 格式
    ''' </summary>
    Public Function getCellNumberFormat(ByVal tpRoot As XmlElement, ByVal sh As Integer, ByVal r As Long, ByVal c As Long, ByRef numberFormatLocal As String) As String
        ' Cleared first so the caller sees an empty local format whenever no style is found.
        numberFormatLocal = ""
        Dim t As XmlElement
        Dim sI As String = ""

        ' Finds the first range element on sheet sh whose inclusive row span r1..r2 and column
        ' span c1..c2 contain (r, c); for example r1=0, r2=9, c1=2, c2=2 matches r=5, c=2. Its "i"
        ' attribute is the style id used as the map key.
        t = tpRoot.SelectSingleNode("ts/t/f[@sh='" & sh & "' and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
        If t Is Nothing = False Then
            sI = t.GetAttribute("i")
        End If
        t = Nothing

        If m_hFormat.ContainsKey(sI) Then
            t = CType(m_hFormat(sI), XmlElement)
        End If

        If t Is Nothing = False Then
            numberFormatLocal = t.GetAttribute("nfl")
            ' The "nfl" attribute goes out through the ByRef parameter while "nf" is the return
            ' value; both are "" when no style matched.
            Return t.GetAttribute("nf")
        End If

        Return ""
    End Function

    ''' <summary>
    ''' 获取对应单元格的格式化信息
    ''' </summary>
    ''' <param name="sh">表索引，自1起</param>
    ''' <param name="r">绝对行，自0起</param>
    ''' <param name="c">绝对列，自0起</param>
    ''' <param name="sV">原始值</param>
    ''' <param name="sTxt">格式化字符串</param>
    Public Sub getValByStyle(ByVal tpRoot As XmlElement, ByVal sh As Integer, ByVal r As Long, ByVal c As Long, ByRef sV As String, ByRef sTxt As String)
        Dim [oN] As XmlElement
        Dim sId As String = ""

        ' Uses the same range search as getCellNumberFormat, then hands the id to the id-based
        ' overload, which leaves sTxt equal to sV when nothing matches.
        [oN] = tpRoot.SelectSingleNode("ts/t/f[@sh='" & sh & "' and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
        If [oN] Is Nothing = False Then
            sId = [oN].GetAttribute("i")
        End If

        Me.getValByStyle(sId, sV, sTxt)
    End Sub

    ''' <summary>
    ''' Number formatting from the node's "d" (decimal places, default 0), "c" (1 turns on group
    ''' separators) and "m" (text put in front) attributes; non-numeric input comes back unchanged.
    ''' </summary>
    Private Function myFormatNumber(ByVal oNode As XmlElement, ByVal sV As String) As String
        If Not IsNumeric(sV) Then
            Return sV
        End If

        Dim d As Integer = 0
        Dim c As Integer = 0
        Dim m As String = ""

        If oNode.Attributes.GetNamedItem("d") Is Nothing = False Then
            d = CInt(oNode.GetAttribute("d"))
        End If
        If oNode.Attributes.GetNamedItem("c") Is Nothing = False Then
            c = CInt(oNode.GetAttribute("c"))
        End If
        If oNode.Attributes.GetNamedItem("m") Is Nothing = False Then
            m = oNode.GetAttribute("m")
        End If

        ' Rounds first, then formats with the same digit count: 1234.567 with d=2 and c=1 gives
        ' "N2" output such as "1,234.57" in a culture that groups with commas, or "1234.57" with
        ' "F2" when c is not 1.
        sV = Math.Round(CDbl(sV), d)
        Dim txt As String
        If c = 1 Then
            txt = CDbl(sV).ToString("N" & d)
        Else
            txt = CDbl(sV).ToString("F" & d)
        End If

        If m <> "" Then
            txt = m & "" & txt
        End If
        Return txt
    End Function

    ''' <summary>
    ''' 获取单元格的显示信息
    ''' </summary>
    ''' <param name="oNode">样式信息</param>
    Private Sub getVal_old(ByVal oNode As XmlElement, ByRef sV As String, ByRef sTxt As String)
        ' Same dispatch on "t" as FormatVal, but number and date handling are written inline, and
        ' sTxt is left untouched when the value is not numeric or not a date.
        Dim d As Integer = 0
        Dim c As Integer = 0
        Dim m As String = ""
        Dim s As String = ""
        Dim t As Integer

        Dim v As String = sV

        t = CInt(oNode.GetAttribute("t"))
        ' t=0 returns without touching sTxt; this routine has no custom-pattern branch.
        If t = 0 Then Return

        If t = 1 Then
            '数值
            If IsNumeric(sV) = False Then
            Else
                If oNode.Attributes.GetNamedItem("d") Is Nothing = False Then
                    d = CInt(oNode.GetAttribute("d"))
                End If
                If oNode.Attributes.GetNamedItem("c") Is Nothing = False Then
                    c = CInt(oNode.GetAttribute("c"))
                End If
                If oNode.Attributes.GetNamedItem("m") Is Nothing = False Then
                    m = oNode.GetAttribute("m")
                End If

                sV = Math.Round(CDbl(sV), d)
                If c = 1 Then
                    sTxt = CDbl(sV).ToString("N" & d)
                Else
                    sTxt = CDbl(sV).ToString("F" & d)
                End If

                If (m <> "") Then
                    sTxt = m & "" & sTxt
                End If
            End If

        ElseIf t = 2 Then
            '百分比
            If IsNumeric(sV) = False Then
            Else
                If oNode.Attributes.GetNamedItem("d") Is Nothing = False Then
                    d = CInt(oNode.GetAttribute("d"))
                End If

                ' The "p" format multiplies by 100 and adds the culture's percent sign, so 0.125
                ' with d=1 shows 12.5 with that sign.
                sTxt = CDbl(sV).ToString("p" & d)
            End If
        ElseIf t = 3 Then
            '时间结构
            If IsDate(sV) = False Then
            Else
                Dim s3 As String

                s = oNode.GetAttribute("s") '对应EXCEL中的类型,文本格式串,整数
                s3 = oNode.GetAttribute("nfl") '对应Excel中格式串,以.分隔的
                ' For date styles every "m" in the stored pattern becomes "M", the month in .NET
                ' patterns; some cases below turn a minute field back after an hour.
                If Left(s, 1) = "d" Then
                    s3 = Replace(s3, "m", "M")
                End If

                Select Case s
                    Case "d1" '年月日
                        ' Month and day here go through getDbnum1 with units and no trailing-zero
                        ' trim, unlike myFormatDateTime.
                        sTxt = getDbnum1(CDate(sV).Year, False) & res.S00248 & getDbnum1(CDate(sV).Month, True) & res.S00249 & getDbnum1(CDate(sV).Day, True) & res.S00250
                    Case "d2" '年月
                        sTxt = getDbnum1(CDate(sV).Year, False) & res.S00248 & getDbnum1(CDate(sV).Month, True) & res.S00249
                    Case "d3" '月日
                        sTxt = getDbnum1(CDate(sV).Month, True) & res.S00249 & getDbnum1(CDate(sV).Day, True) & res.S00250
                    Case "d4" 'yyyy-m-d
                        sTxt = Format(CDate(sV), s3)
                    Case "d5" 'yyyy-mm-dd
                        sTxt = Format(CDate(sV), s3)
                    Case "d6" 'yy-mm-dd
                        sTxt = Format(CDate(sV), s3)
                    Case "d7" '星期(7)
                        ' Weekday with vbSunday gives 1 for Sunday through 7 for Saturday, and
                        ' that number is then passed to WeekdayName.
                        sTxt = Weekday(CDate(sV), vbSunday)
                        sTxt = WeekdayName(sTxt, False, vbUseSystemDayOfWeek)
                    Case "d8"
                        sTxt = Weekday(CDate(sV), vbSunday)
                        ' d8 keeps only the last character of the abbreviated weekday name.
                        sTxt = Right(WeekdayName(sTxt, True, vbUseSystemDayOfWeek), 1)
                    Case "d9"
                        sTxt = Format(CDate(sV), s3)
                    Case "d10"
                        s3 = Replace(s3, "h:MM AM/PM", "h:mm tt")
                        sTxt = Format(CDate(sV), s3)
                    Case "d11"
                        s3 = Replace(s3, "h:MM", "H:mm")
                        sTxt = Format(CDate(sV), s3)
                    Case "d12"
                        sTxt = Format(CDate(sV), s3)
                    Case "d13"
                        sTxt = Format(CDate(sV), s3)
                    Case "d14"
                        sTxt = Format(CDate(sV), s3)
                    Case "d15"
                        sTxt = Format(CDate(sV), s3)
                    Case "d16"
                        sTxt = Format(CDate(sV), s3)
                    Case "d17"
                        sTxt = Format(CDate(sV), s3)
                    Case "d18"
                        sTxt = Format(CDate(sV), s3)
                    Case "d19"
                        sTxt = Format(CDate(sV), s3)
                    Case "d20"
                        sTxt = Format(CDate(sV), s3)
                    Case "d21"
                        sTxt = Format(CDate(sV), s3)
                    Case "d22"
                        sTxt = Format(CDate(sV), s3)

                    Case "t1"
                        ' Styles t1, t3, t5 and t6 switch "h" to "H" so the hour is shown on a
                        ' 24-hour clock.
                        s3 = Replace(s3, "h", "H")
                        sTxt = Format(CDate(sV), s3)
                    Case "t2"
                        s3 = Replace(s3, "AM/PM", "tt")
                        sTxt = Format(CDate(sV), s3)
                    Case "t3"
                        s3 = Replace(s3, "h", "H")
                        sTxt = Format(CDate(sV), s3)
                    Case "t4"
                        s3 = Replace(s3, "AM/PM", "tt")
                        sTxt = Format(CDate(sV), s3)
                    Case "t5"
                        s3 = Replace(s3, "h", "H") '"h时mm分"
                        sTxt = Format(CDate(sV), s3)
                    Case "t6"
                        s3 = Replace(s3, "h", "H")
                        sTxt = Format(CDate(sV), s3)
                    Case "t7"
                        ' The res.S00269 text in the stored pattern is mapped to the .NET "tt"
                        ' designator.
                        s3 = Replace(s3, res.S00269, "tt")
                        sTxt = Format(CDate(sV), s3)
                    Case "t8"
                        s3 = Replace(s3, res.S00269, "tt")
                        sTxt = Format(CDate(sV), s3)
                    Case "t9"
                        sTxt = getDbnum1(Hour(CDate(sV)), True) & res.S00251 & getDbnum1(Minute(CDate(sV)), True) & res.S00252
                    Case "t10"
                        ' t10 puts the designator first, then the 12-hour hour ("%h" is the
                        ' one-letter custom format), both spelled through getDbnum1.
                        sTxt = Format(CDate(sV), "tt") & getDbnum1(Format(CDate(sV), "%h"), True) & res.S00251 & getDbnum1(Minute(CDate(sV)), True) & res.S00252


                    Case Else
                        ' Any unlisted style code falls back to the current culture's short date.
                        sTxt = FormatDateTime(CDate(sV), DateFormat.ShortDate)
                End Select


            End If
        End If


    End Sub

    ''' <summary>
    ''' Spells a number of up to four digits with resource strings: digit k maps to resource
    ''' S00254+k, and when hasUnit is set, positions 1 to 3 add S00264, S00265 or S00266 after the
    ''' digit. A negative value uses its absolute value.
    ''' </summary>
    Private Function getDbnum1(ByVal v As Integer, ByVal hasUnit As Boolean) As String
        Dim numUnits(9) As String
        Dim amtUnits(3) As String
        Dim sTmpUnits(3, 4) As String
        Dim i As Integer

        For i = 0 To 9
            ' Resource names are built at run time, S00254 through S00263, indexed by digit.
            numUnits(i) = CType(res.ResourceManager.GetObject("S00" & (254 + i).ToString), String)
        Next i

        amtUnits(0) = ""
        amtUnits(1) = res.S00264
        amtUnits(2) = res.S00265
        amtUnits(3) = res.S00266

        v = System.Math.Abs(v)
        ' Zero returns the digit-0 string alone; getDbnum1ForDateTime also uses this result as its
        ' trim set.
        If v = 0 Then
            Return numUnits(0)
        End If

        Dim iLen As Integer
        Dim iNewLen As Integer
        Dim j As Integer
        Dim sTmp As String
        Dim sRet As String

        sTmp = CStr(v)
        iLen = Len(sTmp)
        ' Five or more digits skip conversion and come back as plain decimal text.
        If iLen > 4 Then
            Return v
        Else
            iNewLen = -1
            ' Walks the digits from the right, so column 0 is the ones digit with the empty unit;
            ' 25 puts digit 5 in column 0 and digit 2 with unit S00264 in column 1.
            For i = iLen To 1 Step -1
                sRet = Mid(sTmp, i, 1)
                iNewLen = iNewLen + 1

                sTmpUnits(0, iNewLen) = sRet
                sTmpUnits(1, iNewLen) = numUnits(CInt(sRet))
                sTmpUnits(2, iNewLen) = amtUnits(iNewLen)
            Next i
        End If


        j = iNewLen
        sTmp = ""  'New string
        ' Rebuilds from the highest column: 25 with units gives S00256 & S00264 & S00259, and
        ' without units S00256 & S00259. Zero digits are still written, so 20 ends with the
        ' digit-0 string.
        For i = j To 0 Step -1
            If hasUnit Then
                sTmp = sTmp & sTmpUnits(1, i) & sTmpUnits(2, i)
            Else
                sTmp = sTmp & sTmpUnits(1, i)
            End If
        Next i

        ' A result that starts with the digit-1 string followed by the first unit loses its first
        ' character, so 15 with units becomes S00264 & S00259 when each resource is one character;
        ' results of two characters or fewer stay whole.
        If sTmp.Length > 2 Then
            If Left(sTmp, 2) = res.S00255 & res.S00264 Then
                sTmp = Mid(sTmp, 2)
            End If
        End If
        Return sTmp
    End Function

    ''' <summary>
    ''' .Net 按类型格式化日期
    ''' </summary>
    Private Function myFormatDateTime(ByVal s As String, ByVal sNfl As String, ByVal sV As String) As String
        ' Non-date input returns "", so the caller shows an empty text rather than the raw value.
        Dim Txt As String = ""

        If Not IsDate(sV) Then
            Return ""
        End If

        If Left(s, 1) = "d" Then
            ' The same "m" to "M" change as above; d10, d11 and d23 turn the minute back to "mm",
            ' and d11 and d23 also use the 24-hour "H".
            sNfl = Replace(sNfl, "m", "M")
        End If

        Select Case s
            Case "d1" '年月日
                ' The year is spelled digit by digit without units, while month and day go through
                ' getDbnum1ForDateTime, which trims a trailing digit-0 string.
                Txt = getDbnum1(CDate(sV).Year, False) & res.S00248 & getDbnum1ForDateTime(CDate(sV).Month, False) & res.S00249 & getDbnum1ForDateTime(CDate(sV).Day, False) & res.S00250
            Case "d2" '年月
                Txt = getDbnum1(CDate(sV).Year, False) & res.S00248 & getDbnum1ForDateTime(CDate(sV).Month, False) & res.S00249
            Case "d3" '月日
                Txt = getDbnum1ForDateTime(CDate(sV).Month, False) & res.S00249 & getDbnum1ForDateTime(CDate(sV).Day, False) & res.S00250
            Case "d4" 'yyyy-m-d
                Txt = Format(CDate(sV), sNfl)
            Case "d5" 'yyyy-mm-dd
                Txt = Format(CDate(sV), sNfl)
            Case "d6" 'yy-mm-dd
                Txt = Format(CDate(sV), sNfl)
            Case "d7" '星期(7)
                Txt = Weekday(CDate(sV), vbSunday)
                Txt = WeekdayName(Txt, False, vbUseSystemDayOfWeek)
            Case "d8"
                Txt = Weekday(CDate(sV), vbSunday)
                Txt = Right(WeekdayName(Txt, True, vbUseSystemDayOfWeek), 1)
            Case "d9"
                Txt = Format(CDate(sV), sNfl)
            Case "d10"
                sNfl = Replace(sNfl, "h:MM AM/PM", "h:mm tt")
                Txt = Format(CDate(sV), sNfl)
            Case "d11"
                sNfl = Replace(sNfl, "h:MM", "H:mm")
                Txt = Format(CDate(sV), sNfl)
            Case "d12"
                Txt = Format(CDate(sV), sNfl)
            Case "d13"
                Txt = Format(CDate(sV), sNfl)
            Case "d14"
                Txt = Format(CDate(sV), sNfl)
            Case "d15"
                Txt = Format(CDate(sV), sNfl)
            Case "d16"
                Txt = Format(CDate(sV), sNfl)
            Case "d17"
                Txt = Format(CDate(sV), sNfl)
            Case "d18"
                Txt = Format(CDate(sV), sNfl)
            Case "d19"
                Txt = Format(CDate(sV), sNfl)
            Case "d20"
                Txt = Format(CDate(sV), sNfl)
            Case "d21"
                Txt = Format(CDate(sV), sNfl)
            Case "d22"
                Txt = Format(CDate(sV), sNfl)
            Case "d23"
                sNfl = Replace(sNfl, "h:MM", "H:mm")
                Txt = Format(CDate(sV), sNfl)

            Case "t1"
                sNfl = Replace(sNfl, "h", "H")
                Txt = Format(CDate(sV), sNfl)
            Case "t2"
                sNfl = Replace(sNfl, "AM/PM", "tt")
                Txt = Format(CDate(sV), sNfl)
            Case "t3"
                sNfl = Replace(sNfl, "h", "H")
                Txt = Format(CDate(sV), sNfl)
            Case "t4"
                sNfl = Replace(sNfl, "AM/PM", "tt")
                Txt = Format(CDate(sV), sNfl)
            Case "t5"
                sNfl = Replace(sNfl, "h", "H") '"h时mm分"
                Txt = Format(CDate(sV), sNfl)
            Case "t6"
                sNfl = Replace(sNfl, "h", "H")
                Txt = Format(CDate(sV), sNfl)
            Case "t7"
                sNfl = Replace(sNfl, res.S00269, "tt")
                Txt = Format(CDate(sV), sNfl)
            Case "t8"
                sNfl = Replace(sNfl, res.S00269, "tt")
                Txt = Format(CDate(sV), sNfl)
            Case "t9"
                Txt = getDbnum1(Hour(CDate(sV)), True) & res.S00251 & getDbnum1(Minute(CDate(sV)), True) & res.S00252
            Case "t10"
                Txt = Format(CDate(sV), "tt") & getDbnum1(Format(CDate(sV), "%h"), True) & res.S00251 & getDbnum1(Minute(CDate(sV)), True) & res.S00252


            Case Else
                ' Unlisted codes, an empty "s" among them, fall back to the culture's short date.
                Txt = FormatDateTime(CDate(sV), DateFormat.ShortDate)
        End Select

        Return Txt
    End Function

    ''' <summary>
    ''' Without the year flag the number is spelled with units and every trailing digit-0 character
    ''' is trimmed: 10 gives S00255 &amp; S00264 &amp; S00254, getDbnum1's leading-one rule drops
    ''' the first character, and the trim leaves S00264 when each resource is one character.
    ''' </summary>
    Private Function getDbnum1ForDateTime(ByVal value As Integer, ByVal year As Boolean) As String
        If year Then
            Return getDbnum1(value, False)
        Else
            Return getDbnum1(value, True).TrimEnd(getDbnum1(0, False))
        End If
    End Function

    ''' <summary>
    ''' per every section in a date/time format
    ''' </summary>
    Private Function GetDateTimePart(ByVal time As DateTime, ByVal fmt As String, Optional ByVal ci As Globalization.CultureInfo = Nothing) As String
        ' Month and weekday names default to the en-us culture; "aaa" and "aaaa" use res.Culture
        ' instead.
        If ci Is Nothing Then
            ci = New System.Globalization.CultureInfo("en-us")
        End If

        Select Case fmt
            ' These tokens go straight to DateTime.ToString, where "mm" means minutes and "MM" the
            ' month; GetCustumFormat has already decided which of the two each token is.
            Case "yyyy", "yy", "mm", "dd", "ss", "MM"
                Return time.ToString(fmt)
            Case "hh"
                ' "hh" is read as the 24-hour "HH"; GetCustumFormat turns it into a 12-hour value
                ' afterwards when an AM/PM marker is present.
                Return time.ToString(fmt.ToUpper)
            Case "h"
                ' "h" reads the 24-hour "HH" and, like the single letters below, goes through CInt
                ' to drop the leading zero: at 09:05 "h" gives "9" and "m" gives "5".
                Return CInt(time.ToString((fmt & fmt).ToUpper)).ToString
            Case "h", "m", "s", "d", "M"
                Return CInt(time.ToString((fmt & fmt))).ToString
            Case "ddd", "dddd"
                Return time.ToString(fmt, ci)
            Case "mmmmm"
                ' Keeps only the first character of the month name in culture ci.
                Return time.ToString(fmt.ToUpper, ci).Substring(0, 1)
            Case "mmmm", "mmm"
                Return time.ToString(fmt.ToUpper, ci)
            Case ".000", ".00", ".0"
                ' Fractions come from the milliseconds: 250 ms is 0.25, shown as ".250" for ".000"
                ' and ".25" for ".00".
                Return (time.Millisecond / 1000D).ToString(fmt)
            Case "aaaa"
                ' "aaaa" and "aaa" become "dddd" and "ddd", the weekday names in res.Culture.
                Return time.ToString(fmt.Replace("a", "d"), res.Culture)
            Case "aaa"
                Return time.ToString(fmt.Replace("a", "d"), res.Culture)
            Case res.ResourceManager.GetObject("S00269"), "AM/PM", "A/P", "am/pm", "a/p"
                ' The marker is split on "/", and the first half is used before noon and the
                ' second from 12:00 on: "AM/PM" at 15:00 gives "PM", and "a/p" at 09:00 gives "a".
                Return fmt.Split("/")(IIf(time.Hour >= 12, 1, 0))
        End Select

        ' Any token not listed above yields "".
        Return ""
    End Function

    Private Function GetCustumFormat(ByVal txt As String, ByVal fmt As String, ByVal oNode As System.Xml.XmlElement) As String
        ' Applies an Excel-style custom pattern: "@" text patterns, date patterns split into
        ' tokens here, and numeric patterns through Number.numberFormat with myFormatNumber as
        ' fallback; any exception returns txt unchanged.
        Try
            If fmt.StartsWith("@") Then
                ' A pattern starting with "@" puts the value in place of each "@".
                Return fmt.Replace("@", txt)
            End If

            If IsDate(txt) Then
                Dim time As DateTime = CType(txt, DateTime)
                Dim i As Integer
                Dim dNumber As Integer = 0
                Dim m As System.Text.RegularExpressions.Match
                dNumber = 0
                ' A leading "[DBNum1]" sets dNumber to 1, which later spells numeric parts with
                ' resource strings; other DBNum numbers are parsed, but only 1 changes the output
                ' below.
                m = System.Text.RegularExpressions.Regex.Match(fmt, "^\[DBNum(\d+)\]")
                If m.Success Then
                    dNumber = Integer.Parse(m.Result("$1"))
                End If
                ' f keeps the original pattern while sOK becomes a same-length mask used for
                ' finding tokens, so an index found in the mask is the same index in f.
                Dim f As String = fmt
                ' Each "!x" escape becomes two spaces, keeping the length, so escaped letters are
                ' never read as tokens.
                fmt = System.Text.RegularExpressions.Regex.Replace(fmt, "\!.", "  ")

                Dim arrFmt As Char() = fmt.ToCharArray
                ' Bracketed sections and quoted literals are blanked in the mask the same way, so
                ' their text is not split into tokens.
                For Each m In System.Text.RegularExpressions.Regex.Matches(fmt, "\[.*?\]")
                    For i = m.Index To m.Index + m.Length - 1
                        arrFmt(i) = " "c
                    Next
                Next

                For Each m In System.Text.RegularExpressions.Regex.Matches(fmt, """.*?""")
                    For i = m.Index To m.Index + m.Length - 1
                        arrFmt(i) = " "c
                    Next
                Next

                Dim sOK As String = ""
                For Each s As String In arrFmt
                    sOK = sOK & s.ToString
                Next
                ' Longer tokens come before their prefixes ("mmmmm" before "mm", "yyyy" before
                ' "yy"), and "am/pm" is first so its "m" is not taken as a month or minute.
                Dim sTps() As String = {"am/pm", "mmmmm", "mmmm", "mmm", "mm", "m", "ss", "s", _
                                        "dddd", "ddd", "dd", "d", "yyyy", "yy", _
                                        "hh", "h", "ss", "s", _
                                        ".000", ".00", ".0", _
                                        "aaaa", "aaa", _
                                        "上午/下午", "AM/PM", "A/P", "a/p", "MM", "M"}

                Dim s1 As String = sOK
                Dim list As New SortedList(Of Integer, String)
                Dim n As Integer
                Dim p As Integer
                Dim part As String
                For Each s As String In sTps
                    If s1.Contains(s) Then
                        ' Each match is blanked in s1 before the next search, so every position is
                        ' recorded once and the SortedList orders the tokens by where they start.
                        While s1.Contains(s)
                            p = s1.IndexOf(s)
                            n = p + s.Length
                            s1 = s1.Substring(0, p) _
                                & Space(s.Length) _
                                & s1.Substring(n)
                            list.Add(p, s)
                        End While
                    End If
                Next

                Dim keys(list.Keys.Count - 1) As Integer
                list.Keys.CopyTo(keys, 0)
                For i = 0 To keys.Length - 1
                    ' "m" and "mm" default to the month ("M", "MM") and mean minutes only when the
                    ' previous token is an hour or the next one is seconds or a fraction: in
                    ' "yyyy/m/d h:mm:ss" the first is the month and the second the minutes.
                    If list(keys(i)) = "mm" OrElse
                        list(keys(i)) = "m" Then
                        part = list(keys(i)).ToUpper

                        If i > 0 Then
                            If list(keys(i - 1)) = "hh" OrElse
                                list(keys(i - 1)) = "h" Then
                                part = part.ToLower
                            End If
                        End If

                        If i < keys.Length - 1 Then
                            If list(keys(i + 1)) = "ss" OrElse
                               list(keys(i + 1)) = "s" OrElse
                               list(keys(i + 1)) = ".0" OrElse
                               list(keys(i + 1)) = ".00" OrElse
                               list(keys(i + 1)) = ".000" Then
                                part = part.ToLower
                            End If
                        End If

                        ' The case change keeps the length, so the mask and f stay aligned.
                        sOK = sOK.Substring(0, keys(i)) & part _
                            & sOK.Substring(keys(i) + list(keys(i)).Length)
                    End If
                Next


                Dim d = New System.Collections.Generic.Dictionary(Of String, String)
                i = 0
                For Each s As String In sTps
                    ' Each distinct token gets placeholder {i} in sTps order, written at the same
                    ' index into both the mask and f, so they stay aligned even though the lengths
                    ' change.
                    If sOK.Contains(s) Then
                        d.Add(s, "")

                        While sOK.Contains(s)
                            p = sOK.IndexOf(s)
                            n = p + s.Length

                            sOK = sOK.Substring(0, p) & "{" & i.ToString & "}" & sOK.Substring(n)
                            f = f.Substring(0, p) & "{" & i.ToString & "}" & f.Substring(n)
                        End While

                        i += 1
                    End If
                Next

                Dim dKeys(d.Keys.Count - 1) As String
                d.Keys.CopyTo(dKeys, 0)
                For Each k As String In dKeys
                    ' Each key's value becomes its text for this time, computed by
                    ' GetDateTimePart.
                    d(k) = GetDateTimePart(time, k)
                Next

                ' With an AM/PM marker the hour is shown on a 12-hour clock: 15:00 becomes "03"
                ' for hh and "3" for h, and noon and midnight both show 12.
                If d.ContainsKey(CStr(res.ResourceManager.GetObject("S00269"))) OrElse
                    d.ContainsKey("AM/PM") OrElse
                    d.ContainsKey("am/pm") OrElse
                    d.ContainsKey("A/P") OrElse d.ContainsKey("a/p") Then
                    If d.ContainsKey("hh") Then
                        d("hh") = ((CInt(d("hh")) + 11) Mod 12 + 1).ToString("00")
                    End If
                    If d.ContainsKey("h") Then
                        d("h") = ((CInt(d("h")) + 11) Mod 12 + 1).ToString
                    End If
                End If

                ' With [DBNum1], every numeric part is spelled through getDbnum1ForDateTime, and
                ' only "yyyy" is spelled without units.
                If dNumber = 1 Then
                    For Each k As String In dKeys
                        If IsNumeric(d(k)) Then
                            d(k) = getDbnum1ForDateTime(CInt(d(k)), k = "yyyy")
                        End If
                    Next
                End If

                Dim ve(d.Values.Count - 1) As String

                d.Values.CopyTo(ve, 0)

                ' String.Format fills {i} by position from ve, relying on d.Values listing the
                ' values in the order their keys were added.
                f = String.Format(f, ve)

                ' Escape positions are taken from the filled string before they are blanked, and
                ' the blanking keeps the length, so these indices still point into ch.
                Dim mc = System.Text.RegularExpressions.Regex.Matches(f, "\!.")
                f = System.Text.RegularExpressions.Regex.Replace(f, "\!.", "  ")

                Dim ch() As Char = f.ToCharArray
                For i = 0 To ch.Length - 1
                    If CStr(ch(i)) = """" Then
                        ' Assigning "" to a Char stores ChrW(0), which the final loop drops; this
                        ' strips quote marks and bracketed sections from the output.
                        ch(i) = ""
                    End If
                Next

                For Each m In System.Text.RegularExpressions.Regex.Matches(f, "\[.*?\]")
                    For i = m.Index To m.Index + m.Length - 1
                        ch(i) = ""
                    Next
                Next

                For Each m In mc
                    ' Each "!x" escape is restored as x alone: the "!" slot gets the character and
                    ' the following slot is dropped.
                    ch(m.Index) = CChar(m.Value.Substring(1))
                    ch(m.Index + 1) = ""
                Next

                f = ""
                For i = 0 To ch.Length - 1
                    If ch(i) <> ChrW(0) Then
                        f = f & CStr(ch(i))
                    End If
                Next

                Return f
            Else
                ' For values that are not dates, numbers go to Number.numberFormat with the full
                ' pattern, falling back to myFormatNumber on error, and other text is returned as
                ' is.
                If IsNumeric(txt) Then
                    Try
                        Return CStr(Number.numberFormat(txt, fmt))
                    Catch
                        Return myFormatNumber(oNode, txt)
                    End Try
                Else
                    Return txt
                End If
            End If
        Catch ex As Exception
            ' Any failure while formatting yields the unformatted text.
            Return txt
        End Try
    End Function

    Public Sub FormatVal(ByVal oNode As System.Xml.XmlElement, ByRef sV As String, ByRef sTxt As String)
        ' Dispatches on "t": 0 is a custom pattern from "nfl", 3 is date/time by code "s", 1 is a
        ' number, and 2 is a percent; other values leave sTxt untouched. A missing "nfl" reads as
        ' "", which VB's string comparison treats as equal to Nothing, so t=0 then does nothing.
        Dim t As Integer = CInt(oNode.GetAttribute("t"))
        Dim f As String = oNode.GetAttribute("nfl")

        If t = 0 And Not (f = Nothing) Then
            Try
                sTxt = GetCustumFormat(sV, f, oNode)
            Catch ex As Exception

            End Try
        End If

        If t = 3 Then
            If IsDate(sV) Then
                Dim s As String = oNode.GetAttribute("s")

                ' For dates, myFormatDateTime adjusts the "nfl" pattern according to the style
                ' code "s".
                sTxt = myFormatDateTime(s, f, sV)
            ElseIf IsNumeric(sV) AndAlso oNode.GetAttribute("s") = "d7" AndAlso Math.Round(CDbl(sV)) >= 1 AndAlso Math.Round(CDbl(sV)) <= 7 Then
                sTxt = WeekdayName(CInt(sV), False, vbUseSystemDayOfWeek)
            Else
                sTxt = sV
            End If
        ElseIf t = 1 Then
            If IsNumeric(sV) Then
                Try
                    ' The number style first tries Number.numberFormat with the stored pattern and
                    ' falls back to the d, c and m attributes of the same node.
                    sTxt = CStr(Number.numberFormat(sV, f))
                Catch
                    sTxt = myFormatNumber(oNode, sV)
                End Try
            Else
                sTxt = sV
            End If
        ElseIf t = 2 Then
            '百分比
            If IsNumeric(sV) Then
                ' The percent style uses d decimal places, default 0; non-numeric input leaves
                ' sTxt as the caller passed it.
                Dim d As Integer = 0
                If oNode.Attributes.GetNamedItem("d") Is Nothing = False Then
                    d = CInt(oNode.GetAttribute("d"))
                End If
                sTxt = CDbl(sV).ToString("p" & d)
            End If
        End If
    End Sub
End Class
End Namespace
