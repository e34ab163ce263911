' Builds the print-property XML for a case book and rewrites a report template XML when its tables
' hold more or fewer rows or columns than the template. Tmp_refreshPrintProp gets the cached print
' root from GetPrtPropRoot_, which loads it from an ESSheetPropRepo on the first call only. It
' then passes each sheet's page-setup items to PopulateRTPrintProp. Print_expandTp compares each
' growable table with its actual range and calls ExpandTable0 once per direction. ExpandTable0
' shifts the coordinates in the tables, fields, row heights, column widths, cs cells (through
' ExpandTable0_cs) and print properties that lie past a boundary line.
Option Strict Off
Option Explicit On

Imports ESCore
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Windows.Forms
Imports ESFpCore

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Gets the print root before m_oXml is reloaded with the page-setup text. An empty page setup
    ''' exits before the return value is set, so the caller gets Nothing. After an error the message
    ''' is shown and the root filled so far is still returned.
    ''' </summary>
    Private Function Tmp_refreshPrintProp() As XmlElement
        '更新打印配置数据

        On Error GoTo errHandle
        Dim oPrintProp As XmlElement
        oPrintProp = GetPrtPropRoot_()
        Dim sPrintSetup As String
        sPrintSetup = m_oOperator.Print_GetPageSetup()

        If Len(sPrintSetup) = 0 Then Exit Function
        m_oXml.LoadXml(sPrintSetup)
        m_oSheetsPageSetup = m_oXml.DocumentElement

        Dim oSheets As XmlNodeList
        Dim oSheet As XmlElement
        Dim lSheetId As Integer

        ' One ESSheetProp is reused for every item. PropType, RtId and Sh are set once per sheet,
        ' and Reset runs before each item's name and value are filled in.
        Dim sPrintProp_each As ESSheetProp = New ESSheetProp
        Dim bPaperSizeEchoed As Boolean

        With m_oSheetsPageSetup
            oSheets = .ChildNodes
            For Each oSheet In oSheets
                'We should use shName to sync the print prop set in workbookPane, but the shName is not unique in a workbook, so we use sheet Id instead

                bPaperSizeEchoed = False

                sPrintProp_each.PropType = 0
                sPrintProp_each.RtId = m_sRtId
                ' Sheets are matched by the numeric "i" attribute. With Option Strict Off a
                ' non-numeric value raises an error, which goes to errHandle.
                lSheetId = oSheet.GetAttribute("i")
                sPrintProp_each.Sh = lSheetId
                Dim itemProp As XmlElement
                ' Each child element of a sheet becomes one property: its element name is the
                ' property name and its "v" attribute is the value.
                For Each itemProp In oSheet.ChildNodes
                    sPrintProp_each.Reset()
                    sPrintProp_each.PropName = itemProp.Name
                    sPrintProp_each.PropValue1 = itemProp.GetAttribute("v")
                    PopulateRTPrintProp(oPrintProp, sPrintProp_each)
                Next
            Next
        End With
devNext:
        Tmp_refreshPrintProp = oPrintProp
        On Error Resume Next
        sPrintProp_each = Nothing

        Exit Function

errHandle:
        ' Resuming at devNext means a failure partway through still returns the root and skips the
        ' remaining sheets.
        EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "print", True, False)
        Resume devNext
    End Function

    '========================================================================
    '>>函数： GetPrtPropRoot_()
    '
    ' 描述：
    '   返回打印配置的根节点. 如果没有缓存打印配置，则从数据库中读取
    '    . 读取出配置后，将配置写入缓存，并返回缓存中的配置
    '
    ' 返回值：
    '   Success:    打印配置根节点(m_oPrtPropRoot)
    '
    '   Failure:    Empty - (可能的失败原因，创建xml对象失败、获取报表配置失败、)
    '
    ' 调用例子：
    '   set oPrintProp = GetPrtPropRoot_()
    '========================================================================
    Private Function GetPrtPropRoot_() As XmlElement

        ' Once m_oPrtPropRoot is set, later calls return it without touching the repository, so
        ' the repository is read at most once per instance.
        If Not m_oPrtPropRoot Is Nothing Then
            GetPrtPropRoot_ = m_oPrtPropRoot
            Exit Function
        End If
        ' Connect, Init and Load run in this order before Prop is read. The repository is keyed by
        ' m_sRtId with 0 as the second Init argument.
        m_oPrtPropRepo = New ESSheetPropRepo
        m_oPrtPropRepo.Connect(g_newConnState, "", "")

        m_oPrtPropRepo.Init(m_sRtId, 0)
        m_oPrtPropRepo.Load(False)

        m_oXml.LoadXml(m_oPrtPropRepo.Prop)
        m_oPrtPropRoot = m_oXml.DocumentElement
        GetPrtPropRoot_ = m_oPrtPropRoot
    End Function

    ''' <summary>
    ''' Removes the fs, sts, charts and fcsall children under WebContent. SelectSingleNode finds
    ''' only the first match, so one node of each name is removed per call. A template without
    ''' WebContent raises on the first SelectSingleNode.
    ''' </summary>
    Private Sub Print_cutTp_(ByRef tpRoot As XmlElement)
        Dim oWebCotents As XmlElement
        Dim oFsEle As XmlElement
        oWebCotents = tpRoot.SelectSingleNode("WebContent")

        '格线
        oFsEle = oWebCotents.SelectSingleNode("fs")
        If Not oFsEle Is Nothing Then oWebCotents.RemoveChild(oFsEle)

        '格式
        oFsEle = oWebCotents.SelectSingleNode("sts")
        If Not oFsEle Is Nothing Then oWebCotents.RemoveChild(oFsEle)
        '图表
        oFsEle = oWebCotents.SelectSingleNode("charts")
        If Not oFsEle Is Nothing Then oWebCotents.RemoveChild(oFsEle)
        '关联
        oFsEle = oWebCotents.SelectSingleNode("fcsall")
        If Not oFsEle Is Nothing Then oWebCotents.RemoveChild(oFsEle)
    End Sub

    ''' <summary>
    ''' Only tables whose s is not 1 are visited. s=2 grows rows, s=3 grows columns and s=4 does
    ''' both, using the table keyed "T&lt;i&gt;_0". The line count is the actual end minus the
    ''' template end. For example, actual r2=14 and template r2=10 give 4 rows to insert, a negative
    ''' result shrinks the table, and 0 is skipped. The literal 0 passed as insertBase makes each
    ''' call compute its own boundary. An error is reported and the function still returns True.
    ''' </summary>
    Private Function Print_expandTp(ByVal tpRoot As XmlElement, ByVal printProp As XmlElement) As Boolean
        '按打印配置数据 打印范围域
        On Error GoTo errHandle

        Dim objList As XmlNodeList
        objList = tpRoot.SelectNodes("ts/t[@s!=" & 1 & "]")

        Dim objNode1 As XmlElement
        Dim oTable As XlTable
        Dim insertLines As Integer

        For Each objNode1 In objList
            oTable = m_oXlTabs.Item("T" & objNode1.GetAttribute("i"))
            Select Case objNode1.GetAttribute("s")
                Case 2 'Row
                    insertLines = oTable.Rng.r2 - objNode1.GetAttribute("r2")
                    If insertLines Then ExpandTable0(tpRoot, objNode1, printProp, insertLines, "r", 0)
                Case 3 'Col
                    insertLines = oTable.Rng.c2 - objNode1.GetAttribute("c2")
                    If insertLines Then ExpandTable0(tpRoot, objNode1, printProp, insertLines, "c", 0)
                Case 4 'Both
                    oTable = m_oXlTabs.Item("T" & objNode1.GetAttribute("i") & "_0")
                    insertLines = oTable.Rng.r2 - objNode1.GetAttribute("r2")
                    If insertLines Then ExpandTable0(tpRoot, objNode1, printProp, insertLines, "r", 0)
                    insertLines = oTable.Rng.c2 - objNode1.GetAttribute("c2")
                    If insertLines Then ExpandTable0(tpRoot, objNode1, printProp, insertLines, "c", 0)
            End Select
        Next
devNext:
        Print_expandTp = True

        On Error GoTo 0
        Exit Function

errHandle:
        EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "expand report", True, False)
        Resume devNext
    End Function

    ''' <summary>
    ''' Sheets with no paper code, a code of 41 or less, code 256, or an empty paper name are
    ''' skipped. A new name is registered through AddNewPaper. A known name whose stored size
    ''' differs shows a message and exits with False. ghPaperName holds 1-based indexes into
    ''' gaPaperSize, hence lIdx - 1. Sizes are divided by 100 for the cm text, so 2970 shows as
    ''' 29.70cm.
    ''' </summary>
    Private Function Print_verifyPaperName(ByVal oPrintProp As XmlElement) As Boolean
        '以report为单位检查，不同的report的纸张尺寸/名 是否相同
        Dim bExists As Boolean
        Dim sPaperSize, sPaperName As String
        Dim lIdx As Integer
        Dim lWidth, lHeight As String
        Dim objList As XmlNodeList
        Dim objNode As XmlElement
        objList = oPrintProp.SelectNodes("RT/Sheet")
        For Each objNode In objList
            sPaperSize = Print_getPropVal(objNode, esPropName.Sheet_Paper, "", "", "")
            If String.IsNullOrEmpty(sPaperSize) Then GoTo Continue0
            If CInt(sPaperSize) <= 41 OrElse CInt(sPaperSize) = 256 Then GoTo Continue0
            sPaperName = Print_getPropVal(objNode, esPropName.Sheet_PaperName, "", "", "")
            If sPaperName = "" Then GoTo Continue0
            lHeight = Print_getPropVal(objNode, esPropName.Sheet_PaperHeight, "", "", "")
            lWidth = Print_getPropVal(objNode, esPropName.Sheet_PaperWidth, "", "", "")

            bExists = ghPaperName.Contains(sPaperName)

            If bExists = False Then
                Call AddNewPaper(sPaperName, lHeight, lWidth)
            Else
                lIdx = CInt(ghPaperName.Item(sPaperName))
                If gaPaperSize(lIdx - 1).x <> lHeight OrElse gaPaperSize(lIdx - 1).y <> lWidth Then
                    EchoMsgInExcel(GetErrMsg(LoadResString(28623), _
                            sPaperName, _
                        String.Format("{0:######0.00}", lHeight / 100) & "cm x " & String.Format("{0:######0.00}", lWidth / 100) & "cm", _
                        String.Format("{0:######0.00}", gaPaperSize(lIdx - 1).x / 100) & "cm x " & String.Format("{0:######0.00}", gaPaperSize(lIdx - 1).y / 100) & "cm"), _
                        MessageBoxIcon.Exclamation)
                    Exit Function
                End If
            End If
Continue0:
        Next
devNext:
        Print_verifyPaperName = True

    End Function

    ''' <summary>
    ''' 按实际数据对报表进行扩展
    ''' 从落实数据值的角度，认为默认单元格具备旧的性质，因此在工作表中的扩展就是为了对旧的进行覆盖
    ''' </summary>
    Public Function ExpandTable0(ByRef tpRoot As XmlElement, ByRef tNode As XmlElement, ByRef printProp As XmlElement, ByVal insertRowNum As Integer, ByVal insertAt As String, ByRef insertBase As Integer) As Boolean
        ' The boundary oldSecondX is the last line left in place. Anything starting after it moves
        ' by insertRowNum, and anything spanning it has its end stretched. The template root is
        ' changed in place. On success the boundary is written back through insertBase. On failure
        ' the error goes to m_err and the result is False.
        Dim sheetIndex As Integer '表所在的工作表
        Dim oldFirstX, oldFirstY As Integer '扩展行的第一个坐标
        Dim oldSecondX, oldSecondY As Integer '扩展行的第二个坐标
        Dim objList As XmlNodeList
        Dim objNode, objt1 As XmlElement
        Dim shName As String
        Dim objNode1 As XmlElement

        Try

            If insertAt = "r" Then
                oldSecondY = 2
            Else
                oldSecondY = 1
            End If
            '处理行列数组的行列带完全拉开时的坐标
            '这里复制式报表的行坐标的处理原则是按照 扩展方向的第二坐标为数组的第一个单元的坐标
            If tNode.GetAttribute("s") = 3 Then
                ' For column-copy tables (s=3), the start comes from the f child with hm=0 rather
                ' than from the table itself.
                oldFirstX = tNode.SelectSingleNode("f[@hm=0]").Attributes.GetNamedItem(insertAt & "1").Value
                oldFirstY = tNode.SelectSingleNode("f[@hm=0]").Attributes.GetNamedItem(insertAt & "2").Value
            Else
                oldFirstX = tNode.GetAttribute(insertAt & "1")
                oldFirstY = tNode.GetAttribute(insertAt & "2")
            End If
            sheetIndex = tNode.GetAttribute("i")
            ' With no base given, growth uses the line before the table end and shrinking uses the
            ' line after the table start. For example, r1=3, r2=10 growing by 4 gives 9, so items
            ' starting at 10 or later move to 14 or later. A given base is used minus one.
            If insertBase <= 0 Then
                If insertRowNum < 0 Then
                    oldSecondX = tNode.GetAttribute(insertAt & "1") + 1
                Else
                    oldSecondX = tNode.GetAttribute(insertAt & "2") - 1
                End If
            Else
                oldSecondX = insertBase - 1
            End If
            ' This keeps the boundary past the table start. A one-line table with r1=r2=5 that
            ' grows gives 4 from r2-1, so the boundary becomes 5.
            If oldFirstX > oldSecondX Then oldSecondX = oldFirstX

            '处理行高令值
            '先获保存
            shName = tNode.GetAttribute("sh")

            ' The table's own end moves first. Its children also get their end moved unless their
            ' hm equals oldSecondY.
            tNode.SetAttribute(insertAt & "2", tNode.GetAttribute(insertAt & "2") + insertRowNum)
            For Each objt1 In tNode.ChildNodes
                If objt1.GetAttribute("hm") <> oldSecondY Then
                    objt1.SetAttribute(insertAt & "2", objt1.GetAttribute(insertAt & "2") + insertRowNum)
                End If
            Next


            '修改 table.headFoot/field row tag
            objList = tpRoot.SelectNodes("ts/t[@i!='" & sheetIndex & "' and @sh=" & shName & " and @" & insertAt & "1>" & oldSecondX & "]")
            For Each objt1 In objList
                objt1.SetAttribute(insertAt & "1", objt1.GetAttribute(insertAt & "1") + insertRowNum)
                objt1.SetAttribute(insertAt & "2", objt1.GetAttribute(insertAt & "2") + insertRowNum)
            Next

            '修改上一关联
            objList = tpRoot.SelectNodes("ts/t[@i!='" & sheetIndex & "' and @sh=" & shName & " and (@" & insertAt & "1<=" & oldSecondX & " and @" & insertAt & "2>" & oldSecondX & ")]")
            For Each objt1 In objList
                objt1.SetAttribute(insertAt & "2", objt1.GetAttribute(insertAt & "2") + insertRowNum)
            Next


            '修改 table.formula field row tag

            objList = tpRoot.SelectNodes("ts/t/f[../@i!='" & sheetIndex & "' and @sh=" & shName & " and @" & insertAt & "1>" & oldSecondX & "]")
            For Each objt1 In objList
                objt1.SetAttribute(insertAt & "1", objt1.GetAttribute(insertAt & "1") + insertRowNum)
                objt1.SetAttribute(insertAt & "2", objt1.GetAttribute(insertAt & "2") + insertRowNum)
            Next

            '修改上一关联
            objList = tpRoot.SelectNodes("ts/t/f[../@i!='" & sheetIndex & "' and @sh=" & shName & " and (@" & insertAt & "1<=" & oldSecondX & " and @" & insertAt & "2>" & oldSecondX & ")]")
            For Each objt1 In objList
                objt1.SetAttribute(insertAt & "2", objt1.GetAttribute(insertAt & "2") + insertRowNum)
            Next

            '修改 workbook.bkinfo
            objNode = tpRoot.SelectSingleNode("WebContent/bk/sh[@i='" & shName & "']")
            '   503160.1 修正BUG:当目标行属于格式复制/数组的起始行或首行时,需要判断此行的行高和内容是否合并,如果是需要加上扩展的行.
            objNode.SetAttribute(insertAt & "n", objNode.GetAttribute(insertAt & "n") + insertRowNum)
            If insertAt = "r" Then
                ' Row-height and column-width ranges shift each bound on its own, so a range
                ' straddling the boundary keeps its start and gets a longer end.
                objList = objNode.SelectNodes("att/rows/rowheight/row[@r1>" & oldSecondX & "]")
                For Each objNode1 In objList
                    objNode1.SetAttribute("r1", objNode1.GetAttribute("r1") + insertRowNum)
                Next objNode1
                objList = objNode.SelectNodes("att/rows/rowheight/row[@r2>" & oldSecondX & "]")
                For Each objNode1 In objList
                    objNode1.SetAttribute("r2", objNode1.GetAttribute("r2") + insertRowNum)
                Next objNode1
            End If
            If insertAt = "c" Then
                objList = objNode.SelectNodes("att/cols/colwidth/col[@c1>" & oldSecondX & "]")
                For Each objNode1 In objList
                    objNode1.SetAttribute("c1", objNode1.GetAttribute("c1") + insertRowNum)
                Next objNode1
                objList = objNode.SelectNodes("att/cols/colwidth/col[@c2>" & oldSecondX & "]")
                For Each objNode1 In objList
                    objNode1.SetAttribute("c2", objNode1.GetAttribute("c2") + insertRowNum)
                Next objNode1
            End If
            Dim oCsNode As XmlElement
            '//----------对域 cs-node 的进行处理
            oCsNode = tpRoot.SelectSingleNode("WebContent/cs/cssh[@i=" & shName & "]")
            If Not oCsNode Is Nothing Then
                ExpandTable0_cs(oCsNode, insertAt, shName, oldSecondX, _
                                insertRowNum, tpRoot)
            End If
            '///----------对域print0-node  的处理
            If Not printProp Is Nothing Then
                objNode = printProp.SelectSingleNode("RT/Sheet[@sh=" & shName & "]")
                If Not objNode Is Nothing Then

                    Call ExpandTable0_print(objNode, insertAt, shName, oldSecondX, insertRowNum)
                End If
            End If
            ExpandTable0 = True
            ' A later call that passes this value back as insertBase uses one line less as its
            ' boundary.
            insertBase = oldSecondX
        Catch expt As Exception
            m_err.SetError(expt, -1)
        End Try
    End Function

    '//---------------------------------------
    '//对 oCsNode 域进行扩展,包括 to , Rc,R, Rc.,R.c 等形式的行列处理
    '//---------------------------------------
    Private Sub ExpandTable0_cs(ByVal oCsNode As XmlElement, ByVal insertAt As String, _
        ByVal sh As String, ByVal lOldR2 As Integer, _
        ByVal insertRowNum As Integer, _
        ByRef tpNode As XmlElement)

        ' On growth, step 1 shifts cells starting past the boundary before step 2 clones, so the
        ' clones are not shifted again. For example, boundary 9 and growth 3 give clones at 10, 11
        ' and 12. Step 3 stretches multi-line ranges that span the boundary. Clones have no end
        ' coordinate, so step 3 skips them.
        Dim X, lMax As Integer
        Dim oNewNode As XmlElement
        Dim objList As XmlNodeList
        Dim objNode As XmlElement
        If insertRowNum > 0 Then
            '----->(1)先处理 c.1=lOldR2+1
            objList = oCsNode.SelectNodes("c[@" & insertAt & "1>" & lOldR2 & "]")
            For Each objNode In objList
                objNode.SetAttribute(insertAt & "1", objNode.GetAttribute(insertAt & "1") + insertRowNum)
                If objNode.Attributes.GetNamedItem(insertAt & "2") Is Nothing = False Then
                    objNode.SetAttribute(insertAt & "2", objNode.GetAttribute(insertAt & "2") + insertRowNum)
                End If
            Next objNode

            '----->(2)再处理 c.1=lOldR2 ,针对 c.2 =null
            objList = oCsNode.SelectNodes("c[@" & insertAt & "1=" & lOldR2 & " and not(@" & insertAt & "2) ]")
            For Each objNode In objList
                For X = 1 To insertRowNum
                    oNewNode = objNode.CloneNode(True)
                    oCsNode.AppendChild(oNewNode)
                    oNewNode.SetAttribute(insertAt & "1", oNewNode.GetAttribute(insertAt & "1") + X)
                    If oNewNode.Attributes.GetNamedItem(insertAt & "2") Is Nothing = False Then
                        oNewNode.SetAttribute(insertAt & "2", oNewNode.GetAttribute(insertAt & "2") + X)
                    End If
                Next X
            Next objNode

            '----->(3)再处理 (c.1<=lOldR2 and c.2>=lOldR2) and c.1!=c.2
            objList = oCsNode.SelectNodes("c[(@" & insertAt & "1<=" & lOldR2 & " and @" & insertAt & "2>=" & lOldR2 & ") and @" & insertAt & "1!=@" & insertAt & "2]")
            lMax = objList.Count - 1
            For X = 0 To lMax
                objNode = objList.Item(X)
                objNode.SetAttribute(insertAt & "2", objNode.GetAttribute(insertAt & "2") + insertRowNum)
            Next X
        Else
            ' On shrinking, the count is made positive. Cells lying wholly inside [boundary,
            ' boundary+n) are removed. For example, boundary 4 and n=2 remove cells starting at 4
            ' or 5 whose end is absent or also 4 or 5.
            insertRowNum = System.Math.Abs(insertRowNum)
            objList = oCsNode.SelectNodes("c[@" & insertAt & "1>=" & lOldR2 & " and @" & insertAt & "1<" & lOldR2 + insertRowNum & " and (not(@" & insertAt & "2) or @" & insertAt & "2>=" & lOldR2 & " and @" & insertAt & "2<" & lOldR2 + insertRowNum & " ) ]")
            '----->(1)先处理 lOldR2<=c.1<lOldR2+insertRowNum
            If objList.Count > 0 Then
                For Each objNode In objList
                    oCsNode.RemoveChild(objNode)
                Next objNode
            End If

            '----->(2)在处理一般的coord向上移动 c.1<=lOldR2 < c.2
            objList = oCsNode.SelectNodes("c[@" & insertAt & "1<" & lOldR2 & " and @" & insertAt & "2>=" & lOldR2 & "]")
            If objList.Count > 0 Then
                DelRc_procNode(objList, insertAt, lOldR2, insertRowNum, "up")
            End If

            '----->(3)在处理一般的coord向中间压缩c.1>=lOldR2 and c.1<lOldR2+insertRowNum and c.2>=lOldR2+insertRowNum
            objList = oCsNode.SelectNodes("c[@" & insertAt & "1>=" & lOldR2 & "and @" & insertAt & "1<" & lOldR2 + insertRowNum & " and @" & insertAt & "2>=" & lOldR2 + insertRowNum & "]")
            If objList.Count > 0 Then
                DelRc_procNode(objList, insertAt, lOldR2, insertRowNum, "middle")
            End If

            '----->(4)处理c.1>+lOldR2+insertRowNum的单元下移的情况
            objList = oCsNode.SelectNodes("c[@" & insertAt & "1>=" & lOldR2 + insertRowNum & "]")
            If objList.Count > 0 Then
                DelRc_procNode(objList, insertAt, lOldR2, insertRowNum, "down")
            End If
        End If
    End Sub

End Class
