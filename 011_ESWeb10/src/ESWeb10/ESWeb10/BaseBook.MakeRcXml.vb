' Turns the sheet values held in ArrV into a compact XML string, shaped by the template tables
' under moTpRoot. makeRcXml walks each template t element and reads every field's cell through
' getValForXml. It writes matching t, r and f elements under a new d root, and the t element's s
' attribute picks one of four layouts: one fixed row, repeating rows, repeating columns, or a
' two-axis area. When needChkNull is set, required fields left empty are reported through the
' ByRef outputs hasError, errSheetNo and errSpec. In print mode each f also gets formatted text
' and shape data, and two print helpers run after all tables are built.
Imports System.Xml


Imports ESWeb10.ESWeb10

Imports ESCal3

Namespace ESWeb10.ESWeb10

    Partial Public Class BaseBook
        ''' <summary>
        ''' Builds the data XML for moTpRoot and returns it as a string, or an empty string when
        ''' moTpRoot is not set. hasError is never cleared here, so it and errSheetNo only change
        ''' when the first error is found. errSpec must be supplied whenever needChkNull is true,
        ''' because error entries are added to it directly. sh limits the tables to one sheet only
        ''' when useForPrint is also true.
        ''' </summary>
        Public Function makeRcXml(Optional ByVal moTpRootOld As XmlElement = Nothing,
                                  Optional ByVal topTagIsRc As Boolean = True,
                                  Optional ByVal needChkNull As Boolean = False,
                                  Optional ByVal needChkDataType As Boolean = False,
                                  Optional ByRef hasError As Boolean = False,
                                  Optional ByRef errSheetNo As Integer = -1,
                                  Optional ByRef errSpec As ArrayList = Nothing,
                                  Optional ByRef useForPrint As Boolean = False,
                                  Optional ByRef sh As Integer = -1,
                                  Optional ByVal mRm As System.Resources.ResourceManager = Nothing) _
                                  As String
            'on non web network,moTpRootOld is printsum,ts/t is default,in which sh could be used to limit special sheet.
            Dim i As String, j As Integer
            Dim inblock_y As Integer
            Dim inblock_x As Integer
            Dim y As Integer
            Dim x As Integer
            Dim newT As Boolean
            Dim newF As Boolean
            Dim nextF As Boolean
            Dim useCalSeq As Boolean
            Dim useCalSeqOld As Boolean
            Dim useCalSeqT As Boolean
            Dim calSeq As Integer
            Dim calSeqOld As Integer
            Dim calSeqT As Integer

            Dim lvXpath As String = ""
            Dim r1 As Integer
            Dim c1 As Integer
            Dim tp As Integer, fld As Integer
            Dim docTmp As XmlDocument
            Dim tempStr As String
            Dim xr As Integer
            Dim xTpEleOld As XmlElement = Nothing
            Dim rnodeStart As Integer

            Dim rcEle As XmlElement = Nothing
            Dim ridx As Integer
            Dim tidx As String
            Dim tesaoEleOld As XmlElement = Nothing
            Dim tesaoEle As XmlElement = Nothing

            Dim rEleOld As XmlElement = Nothing
            Dim rEle As XmlElement = Nothing
            Dim cEleOld As XmlElement = Nothing
            Dim cEle As XmlElement = Nothing
            Dim fEleOld As XmlElement = Nothing
            Dim fEle As XmlElement = Nothing
            Dim ele As XmlElement = Nothing

            Dim ss As Integer
            ' The check is on the member moTpRoot, which every later step reads; nothing is built
            ' without it.
            If moTpRoot Is Nothing Then
                Return String.Empty
            End If
            Dim hasVal As Boolean
            Dim hasNull As Boolean
            Dim hasNullTmp As Boolean

            newT = False '主要是用于进行编辑状态下，新插入了行列后，样式就出不来的问题。
            'hasNull1: row
            Dim lvNullRc1 As String
            lvNullRc1 = ""
            'hasNull2: area
            Dim lvNullRc2 As String
            lvNullRc2 = ""
            hasVal = True
            hasNull = True
            Dim rnoVal As String
            Dim useMReplace As Boolean

            Dim RcDoc As New System.Xml.XmlDocument
            Dim rcEleOldByRno As XmlElement
            Dim nowCalRowStart As Integer
            Dim cell1 As XmlElement
            Dim cell2 As XmlElement
            Dim t As Integer
            Dim r As Integer
            Dim c As Integer
            Dim t_r_c As String = ""
            Dim rvs_docValXHt As String = ""
            Dim xval As String
            Dim shapeloc As XmlElement
            Dim noNeedUpdateR As Integer
            Dim noNeedUpdateC As Integer
            Dim tpDataNew As XmlElement
            Dim sst As String
            Dim RnoScopeCellList(,) As String
            Dim RncTpCellGrpByR(,) As String
            Dim rowsCellProvided As Integer
            Dim rowsCellMissing As Integer
            Dim uniqueRnoMissing As Integer
            Dim arrTmp As Object
            Dim arrTmp1 As Object
            Dim nullIdx As Integer
            Dim ariseIdx As Integer
            Dim openCoverFixedAreaInPrint As Integer
            Dim onePageForCommonCover As Boolean
            Dim WCT_Is_ForCover1Print As Boolean
            Dim oneSheetTps As XmlNodeList = Nothing
            ' Outside print mode, or when no sheet is given, every t element at any depth is
            ' taken. Otherwise only ts/t children whose sh equals the given sheet number are
            ' taken; for example sh=2 selects ts/t[@sh=2].
            If Not useForPrint OrElse sh = -1 Then
                oneSheetTps = moTpRoot.GetElementsByTagName("t")
            Else
                oneSheetTps = moTpRoot.SelectNodes("ts/t[@sh=" & sh & "]")
            End If
            ' rcEle is cleared just before the test, so a new d root is always made. Any reuse of
            ' t, r and f elements further down happens only between tables handled in this same
            ' call.
            rcEle = Nothing
            If rcEle Is Nothing Then
                rcEle = RcDoc.CreateElement("d")
                newT = True
            End If

            '因为现在002体系的xml是在服务端生成的，对于导出excel，里面的日期型，都是原始的double型。
            '以前的.net114xml，是已经格式化好的日期型，但是这种日期型再进行导出，会有问题。所以两种并存可以用isdate来判断。
            '以前说的bug8845描述的是这种情况，但是找不到了，所以没有复现。仍然记录在案。
            'modify 在--------------------------------
            For Each tpEleOld As XmlElement In oneSheetTps
                ' The per-row list of empty required cells starts fresh for each table.
                lvNullRc1 = ""
                ' The sheet number in sh is one-based, so sh=1 gives index 0; this index selects
                ' the sheet in ArrV and is what error entries record under "t".
                ariseIdx = CDbl(tpEleOld.GetAttribute("sh")) - 1  '指的ariseidx，从0基

                ss = tpEleOld.GetAttribute("s")
                tidx = tpEleOld.GetAttribute("i")

                ' A t element with this i already exists only if an earlier template table in this
                ' call carried the same i; its rows are then reused by position instead of
                ' rebuilt.
                tesaoEle = rcEle.SelectSingleNode("t[@i='" & tidx & "']")
                If tesaoEle Is Nothing Then  '第二个以后的表
                    newT = True
                Else
                    newT = False
                    ' Area tables keep their block size on the output t: rn1 is the row span of
                    ' the hm=1 field and rn2 the column span of the hm=2 field, e.g. r1=4 and r2=9
                    ' give rn1=6. The area branch below reads these back, so both the new and the
                    ' reused path must set them.
                    If (ss = 4) Then
                        ele = tpEleOld.SelectSingleNode("f[@hm=1]")
                        tesaoEle.SetAttribute("rn1", CLng(ele.GetAttribute("r2")) - CLng(ele.GetAttribute("r1")) + 1)
                        ele = tpEleOld.SelectSingleNode("f[@hm=2]")
                        tesaoEle.SetAttribute("rn2", CLng(ele.GetAttribute("c2")) - CLng(ele.GetAttribute("c1")) + 1)
                    End If
                    '在2.11.6版本之前（包括此版本），在编辑表页，如果进行了插入列或者行时，会发生tesaoEle里面，r节点或f节点loss的情况。
                End If
                If newT Then
                    tesaoEle = RcDoc.CreateElement("t")
                    rcEle.AppendChild(tesaoEle)
                    tesaoEle.SetAttribute("i", tidx)
                    If (ss = 4) Then
                        ele = tpEleOld.SelectSingleNode("f[@hm=1]")
                        tesaoEle.SetAttribute("rn1", CLng(ele.GetAttribute("r2")) - CLng(ele.GetAttribute("r1")) + 1)
                        ele = tpEleOld.SelectSingleNode("f[@hm=2]")
                        tesaoEle.SetAttribute("rn2", CLng(ele.GetAttribute("c2")) - CLng(ele.GetAttribute("c1")) + 1)
                    End If
                End If

                ' Single-row layout: every field of the table lands in one r element with n=1,
                ' which is reused if the t already has children.
                If ss = 1 Then  'base uses this 只有一行
                    If Not newT AndAlso tesaoEle.ChildNodes.Count > 0 Then  '第二个以后的表
                        rEle = tesaoEle.FirstChild
                    Else
                        newT = True
                        rEle = RcDoc.CreateElement("r")
                        rEle.SetAttribute("n", 1)
                        tesaoEle.AppendChild(rEle)
                    End If
                    For Each fEleOld In tpEleOld.ChildNodes

                        i = fEleOld.GetAttribute("i")
                        y = CInt(fEleOld.GetAttribute("r1"))
                        x = CInt(fEleOld.GetAttribute("c1"))
                        t = fEleOld.GetAttribute("bt")
                        tempStr = getValForXml(ArrV, ariseIdx, y, x, hasError, errSheetNo, errSpec, needChkDataType, t, rvs_docValXHt)
                        ' A field counts as filled when it is non-empty, except for bt 1, where
                        ' "0" also counts as empty. So "0" in a bt 2 field is a value, but in a bt
                        ' 1 field it is not. hasVal starts True and is cleared by the first filled
                        ' field, so True means nothing was found.
                        If (t <> 1 AndAlso tempStr <> "") OrElse (t = 1 AndAlso tempStr <> "0" AndAlso tempStr <> "") Then
                            hasVal = False
                        Else
                            If needChkNull AndAlso fEleOld.GetAttribute("nn") = 1 Then
                                lvNullRc1 = lvNullRc1 & "," & y.ToString & ":" & x.ToString
                            End If
                        End If
                        ' In the single-row layout each empty required field is reported at once.
                        ' hasError and errSheetNo are set only by the first error, so errSheetNo
                        ' keeps the first sheet that failed. Each entry is a Hashtable with sheet
                        ' index, row, column, "*" and the optional pp.
                        If needChkNull AndAlso fEleOld.GetAttribute("nn") = 1 Then
                            If (t = 1 AndAlso (tempStr = "0" OrElse tempStr = "")) OrElse (t <> 1 AndAlso tempStr = "") Then
                                If Not hasError Then
                                    hasError = True
                                    errSheetNo = ariseIdx
                                End If
                                Dim row As New Hashtable
                                row.Add("t", ariseIdx)
                                row.Add("r", y)
                                row.Add("c", x)
                                row.Add("err", "*")
                                If fEleOld.GetAttribute("pp") <> "" Then
                                    row.Add("pp", fEleOld.GetAttribute("pp"))
                                End If
                                errSpec.Add(row)
                            End If
                        End If

                        ' Fields are matched by their i attribute, so a reused row keeps its
                        ' element and only gets its value refreshed.
                        fEle = rEle.SelectSingleNode("f[@i='" & i & "']")
                        If fEle Is Nothing Then
                            fEle = RcDoc.CreateElement("f")
                            rEle.AppendChild(fEle)
                            fEle.SetAttribute("i", fEleOld.GetAttribute("i"))
                            ' Style codes -1 and -3 are stored as 0; any other s is copied as is.
                            fEle.SetAttribute("s", IIf(fEleOld.GetAttribute("s") = -1 OrElse fEleOld.GetAttribute("s") = -3, 0, fEleOld.GetAttribute("s")))
                            fEle.SetAttribute("bt", t)
                        End If
                        ' In print mode txt holds the display text. For every bt except 7 it is
                        ' first run through moFormat.getValByStyle, and fields with s = -3 always
                        ' get an empty txt.
                        If useForPrint Then
                            If t <> 7 Then
                                moFormat.getValByStyle(i, tempStr, rvs_docValXHt)
                            End If
                            If fEleOld.GetAttribute("s") = "-3" Then
                                fEle.SetAttribute("txt", "")
                            Else
                                fEle.SetAttribute("txt", rvs_docValXHt)
                            End If
                            If t = 6 Then
                                SetShapeInfoForPrint(fEle, ariseIdx, y, x)
                            End If
                        End If
                        ' Date fields can hold either a raw number or a formatted date string. For
                        ' bt 3, a string that IsDate accepts is turned into its number by
                        ' PubWeb.dateToNum, and v is written only if that result is numeric;
                        ' otherwise any existing v stays as it was.
                        If t = 3 AndAlso IsDate(tempStr) Then
                            tempStr = PubWeb.dateToNum(tempStr)
                            If IsNumeric(tempStr) Then fEle.SetAttribute("v", tempStr)
                        Else
                            fEle.SetAttribute("v", tempStr)
                        End If
                    Next
                    tesaoEle.SetAttribute("rn", 1)
                ElseIf ss = 2 OrElse ss = 3 Then  'tps or tpr
                    ' Here the start row and column come from the table element itself, unlike the
                    ' area branch, where they come from its hm=0 field.
                    rnodeStart = CInt(tpEleOld.GetAttribute("r1"))
                    c1 = CInt(tpEleOld.GetAttribute("c1"))
                    ridx = 0
                    hasVal = True
                    If ss = 2 Then
                        ' This is the last offset, not a count: r1=5 and r2=7 give 2, and the loop
                        ' runs j = 0, 1, 2 for rows 5, 6 and 7.
                        uniqueRnoMissing = tpEleOld.GetAttribute("r2") - rnodeStart
                    Else
                        uniqueRnoMissing = tpEleOld.GetAttribute("c2") - c1
                    End If
                    For j = 0 To uniqueRnoMissing
                        hasVal = True
                        ' Output rows are reused by position ridx, not by n. Past the existing
                        ' children a new r is made, and newT then forces new f elements for the
                        ' whole row.
                        If ridx > tesaoEle.ChildNodes.Count - 1 Then
                            newT = True
                            rEle = RcDoc.CreateElement("r")
                            tesaoEle.AppendChild(rEle)
                            rEle.SetAttribute("n", j + 1)
                        Else
                            newT = False
                            rEle = tesaoEle.ChildNodes.Item(ridx)
                            rEle.SetAttribute("n", j + 1)
                        End If
                        ridx = ridx + 1
                        If ss = 2 Then  'tps
                            y = rnodeStart + j
                        Else  'tpr
                            x = c1 + j
                        End If
                        '有可能在导出excel的时候，源数据区域是r或c开头的，但导出数据区域是f开头的，所以下面这个if前的for，是用tps为准的。
                        '特别注意：再下面的for里面，有一个nextF的概念，如果用的导出数据的r或c为准即以rEleOld为准，那么有可能找不到nextF的对象。
                        For Each ele In tpEleOld.ChildNodes
                            i = ele.GetAttribute("i")
                            If ss = 2 Then  'tps
                                x = ele.GetAttribute("c1")
                            Else  'tpr
                                y = ele.GetAttribute("r1")
                            End If
                            t = ele.GetAttribute("bt")
                            tempStr = getValForXml(ArrV, ariseIdx, y, x, hasError, errSheetNo, errSpec, needChkDataType, t, rvs_docValXHt)
                            If (t <> 1 AndAlso tempStr <> "") OrElse (t = 1 AndAlso tempStr <> "0" AndAlso tempStr <> "") Then
                                hasVal = False
                            Else
                                If needChkNull AndAlso ele.GetAttribute("nn") = 1 Then
                                    lvNullRc1 = lvNullRc1 & "," & y.ToString & ":" & x.ToString
                                    lvNullRc1 &= ":"
                                    If ele.GetAttribute("pp") <> "" Then
                                        lvNullRc1 &= ele.GetAttribute("pp")
                                    End If
                                End If
                            End If
                            ' On a new row the lookup is skipped, since fEle may still point at an
                            ' element from the previous field and must not be reused.
                            If Not newT Then
                                fEle = rEle.SelectSingleNode("f[@i='" & i & "']")
                            End If
                            If fEle Is Nothing OrElse newT Then
                                fEle = RcDoc.CreateElement("f")
                                rEle.AppendChild(fEle)
                                fEle.SetAttribute("i", ele.GetAttribute("i"))
                                fEle.SetAttribute("s", IIf(ele.GetAttribute("s") = -1 OrElse ele.GetAttribute("s") = -3, 0, ele.GetAttribute("s")))
                                fEle.SetAttribute("bt", t)
                            End If
                            If useForPrint Then
                                If t <> 7 Then
                                    moFormat.getValByStyle(i, tempStr, rvs_docValXHt)
                                End If
                                If ele.GetAttribute("s") = "-3" Then
                                    fEle.SetAttribute("txt", "")
                                Else
                                    fEle.SetAttribute("txt", rvs_docValXHt)
                                End If
                                ' Shape data is attached here for bt 6, 22 and 23; the single-row
                                ' branch does it for bt 6 only and the area branch not at all.
                                Select Case t
                                    Case 6, 22, 23
                                        SetShapeInfoForPrint(fEle, ariseIdx, y, x)
                                End Select
                            End If
                            If t = 3 AndAlso IsDate(tempStr) Then
                                tempStr = PubWeb.dateToNum(tempStr)
                                If IsNumeric(tempStr) Then fEle.SetAttribute("v", tempStr)
                            Else
                                fEle.SetAttribute("v", tempStr)
                            End If
                        Next

                        ' nu=1 marks a row in which no field had a value.
                        If hasVal Then
                            rEle.SetAttribute("nu", 1)
                        Else
                            rEle.SetAttribute("nu", 0)
                        End If

                        ' An empty row that was just created is dropped again and ridx stepped
                        ' back, so the next row takes its place; rows that already existed are
                        ' kept with nu=1. n still follows j, so if row 6 of rows 5 to 7 is empty,
                        ' the output is r n=1 and r n=3 with rn=2.
                        If hasVal Then
                            If newT Then  '为空的行，都不生成，那么后面的for，肯定是即时的源行，也是新生成的，不可能有旧的
                                '如果是至少修改或当前行有数据的行，才会有新增的. 也会有从后面为空的行传到前面的机会，所以这里，newT就不能直接放入
                                tesaoEle.RemoveChild(rEle)
                                ridx = ridx - 1
                            End If
                        End If
                        ' Required-field errors are raised only for rows that hold some value; a
                        ' wholly blank row raises none. Each collected entry has the form
                        ' row:column:pp, and Substring(1) drops the leading comma before the list
                        ' is split.
                        If needChkNull AndAlso Not hasVal AndAlso lvNullRc1 <> "" Then
                            If Not hasError Then
                                hasError = True
                                errSheetNo = ariseIdx
                            End If
                            lvNullRc1 = lvNullRc1.Substring(1)
                            arrTmp = lvNullRc1.Split(",")
                            For nullIdx = 0 To UBound(arrTmp)
                                Dim row As New Hashtable
                                row.Add("t", ariseIdx)
                                row.Add("r", Split(arrTmp(nullIdx), ":")(0))
                                row.Add("c", Split(arrTmp(nullIdx), ":")(1))
                                row.Add("err", "*")
                                ' Every entry is built with two colons, so index 2 exists even
                                ' when pp is empty, and an empty pp is left out of the Hashtable.
                                If Split(arrTmp(nullIdx), ":")(2) <> "" Then
                                    row.Add("pp", Split(arrTmp(nullIdx), ":")(2))
                                End If
                                errSpec.Add(row)
                            Next
                        End If
                        lvNullRc1 = ""
                    Next

                    ' When every row was empty and new, all of them were removed. The last one is
                    ' put back with n=1 so the table still has one r, and rn=0 shows that it holds
                    ' no data.
                    If ridx = 0 Then 'tpr无列
                        rEle.SetAttribute("n", 1)
                        If rEle IsNot Nothing Then tesaoEle.AppendChild(rEle)
                        tesaoEle.SetAttribute("rn", 0)
                    Else
                        tesaoEle.SetAttribute("rn", ridx)
                    End If
                ElseIf ss = 4 Then  'tpa
                    ' The hm=0 field anchors the data block at its r1 and c1; rn1 and rn2, set
                    ' above, give how many rows and columns the block spans.
                    fEleOld = tpEleOld.SelectSingleNode("f[@hm=0]")
                    '为了加快速度，将tpescrowxls的4个节点中的r1,c1从CStr转成CInt
                    rowsCellProvided = tesaoEle.GetAttribute("rn1")
                    uniqueRnoMissing = tesaoEle.GetAttribute("rn2")
                    rnodeStart = CInt(fEleOld.GetAttribute("r1"))
                    c1 = CInt(fEleOld.GetAttribute("c1"))
                    ridx = 0
                    nextF = False

                    ' Each block cell becomes its own r element, so a 3 by 4 block yields 12 r
                    ' elements numbered 1 to 12, row by row.
                    For inblock_y = 0 To rowsCellProvided - 1
                        For inblock_x = 0 To uniqueRnoMissing - 1
                            hasVal = True
                            hasNull = True
                            If ridx > tesaoEle.ChildNodes.Count - 1 Then
                                newT = True  '说明在json里面默认会有和模板r的数量一致。在json里面没有r xml标记，说明此行是新插入的。
                                rEle = RcDoc.CreateElement("r")
                                tesaoEle.AppendChild(rEle)
                                rEle.SetAttribute("n", ridx + 1)
                            Else
                                newT = False
                                rEle = tesaoEle.ChildNodes.Item(ridx)
                                rEle.SetAttribute("n", ridx + 1)
                            End If
                            ridx = ridx + 1
                            ' On r, x holds the sheet row and y the sheet column, the opposite of
                            ' the local y and x used for reading.
                            rEle.SetAttribute("x", inblock_y + rnodeStart)
                            rEle.SetAttribute("y", inblock_x + c1)

                            For Each fEleOld In tpEleOld.ChildNodes
                                i = fEleOld.GetAttribute("i")
                                t = fEleOld.GetAttribute("bt")
                                ' An hm 0 field reads the block cell itself, an hm 1 field reads
                                ' its own column on the cell's row, and an hm 2 field reads its
                                ' own row in the cell's column. With start (10,3) and offsets
                                ' (1,2), hm 0 reads (11,5), an hm 1 field at column 1 reads
                                ' (11,1), and an hm 2 field at row 8 reads (8,5).
                                Select Case fEleOld.GetAttribute("hm")
                                    Case CStr(0)
                                        y = rnodeStart + inblock_y
                                        x = c1 + inblock_x
                                    Case CStr(1)
                                        y = rnodeStart + inblock_y
                                        x = fEleOld.GetAttribute("c1")
                                    Case CStr(2)
                                        y = fEleOld.GetAttribute("r1")
                                        x = c1 + inblock_x
                                End Select
                                tempStr = getValForXml(ArrV, ariseIdx, y, x, hasError, errSheetNo, errSpec, needChkDataType, t, rvs_docValXHt)
                                ' Only hm 0 values clear hasVal, whereas any filled field clears
                                ' hasNull, which decides nu below.
                                If (t <> 1 AndAlso tempStr <> "") OrElse (t = 1 AndAlso tempStr <> "0" AndAlso tempStr <> "") Then
                                    If fEleOld.GetAttribute("hm") = 0 Then
                                        hasVal = False
                                    End If
                                End If
                                If (t <> 1 AndAlso tempStr <> "") OrElse (t = 1 AndAlso tempStr <> "0" AndAlso tempStr <> "") Then
                                    hasNull = False
                                Else
                                    If needChkNull AndAlso fEleOld.GetAttribute("nn") = 1 Then
                                        t_r_c = y.ToString & ":" & x.ToString & ":" & fEleOld.GetAttribute("pp")
                                        ' Header fields are read again for every cell in their row
                                        ' or column, so an entry already gathered in lvNullRc2 is
                                        ' skipped and each empty cell is reported once.
                                        If ("," & lvNullRc2 & ",").IndexOf("," & t_r_c & ",") < 0 Then
                                            lvNullRc1 = lvNullRc1 & "," & t_r_c
                                        End If
                                        ' nextF is reset only once per table, so after the first
                                        ' empty required data field the lists of all later cells
                                        ' are kept.
                                        If fEleOld.GetAttribute("hm") = 0 Then
                                            nextF = True
                                        End If
                                    End If
                                End If

                                If Not newT Then
                                    fEle = rEle.SelectSingleNode("f[@i='" & i & "']")
                                End If
                                If newT OrElse fEle Is Nothing Then
                                    fEle = RcDoc.CreateElement("f")
                                    rEle.AppendChild(fEle)
                                    fEle.SetAttribute("i", fEleOld.GetAttribute("i"))
                                    fEle.SetAttribute("s", IIf(fEleOld.GetAttribute("s") = -1 OrElse fEleOld.GetAttribute("s") = -3, 0, fEleOld.GetAttribute("s")))
                                    fEle.SetAttribute("bt", t)
                                End If
                                If useForPrint Then
                                    If t <> 7 Then
                                        moFormat.getValByStyle(i, tempStr, rvs_docValXHt)
                                    End If
                                    If fEleOld.GetAttribute("s") = "-3" Then
                                        fEle.SetAttribute("txt", "")
                                    Else
                                        fEle.SetAttribute("txt", rvs_docValXHt)
                                    End If
                                End If
                                If t = 3 AndAlso IsDate(tempStr) Then
                                    tempStr = PubWeb.dateToNum(tempStr)
                                    If IsNumeric(tempStr) Then fEle.SetAttribute("v", tempStr)
                                Else
                                    fEle.SetAttribute("v", tempStr)
                                End If
                            Next

                            ' nu=1 here means that no field at all, headers included, had a value
                            ' for this cell.
                            If hasNull Then
                                rEle.SetAttribute("nu", 1)
                            Else
                                rEle.SetAttribute("nu", 0)
                            End If
                            ' A cell's empty-field list is kept when its data field had a value or
                            ' once nextF is set; the lists of other cells are dropped.
                            If needChkNull Then
                                If Not hasVal OrElse nextF Then
                                    If lvNullRc1 <> "" Then
                                        lvNullRc2 &= lvNullRc1
                                    End If
                                End If
                            End If
                            lvNullRc1 = ""
                        Next
                    Next  'inblock_y = 0 To rowsCellProvided - 1
                    ' Area errors are reported once per table, after all block cells are read.
                    ' Each entry holds row, column and the field's pp.
                    If lvNullRc2 <> "" Then
                        If Not hasError Then
                            hasError = True
                            errSheetNo = ariseIdx
                        End If
                        lvNullRc2 = lvNullRc2.Substring(1)
                        arrTmp1 = lvNullRc2.Split(",")
                        For nullIdx = 0 To UBound(arrTmp1)
                            Dim row1 As New Hashtable
                            row1.Add("t", ariseIdx)
                            row1.Add("r", Split(arrTmp1(nullIdx), ":")(0))
                            row1.Add("c", Split(arrTmp1(nullIdx), ":")(1))
                            row1.Add("err", "*")
                            If Split(arrTmp1(nullIdx), ":")(2) <> "" Then
                                row1.Add("pp", Split(arrTmp1(nullIdx), ":")(2))
                            End If
                            errSpec.Add(row1)
                        Next
                        lvNullRc2 = ""
                    End If
                    ' Area rows are never removed, so rn always equals rn1 times rn2.
                    tesaoEle.SetAttribute("rn", ridx)
                End If  'end of 是tdr or tdrc
            Next

            'modify 在--------------------------------
            If useForPrint Then
                ' The print helpers run only after every table is built; they receive the template
                ' root, the finished d element or ArrV, and the sheet filter.
                print_cutSheet(moTpRoot, rcEle, sh)
                makeRcXml_getCellNotInFld(ArrV, sh)
            End If
            ' With topTagIsRc the d root is wrapped, giving <rc><d>…</d></rc>; otherwise the d
            ' element alone is returned.
            If topTagIsRc Then
                ele = RcDoc.CreateElement("rc")
                ele.AppendChild(rcEle)
                makeRcXml = ele.OuterXml
            Else
                makeRcXml = rcEle.OuterXml
            End If
        End Function

    End Class

End Namespace
