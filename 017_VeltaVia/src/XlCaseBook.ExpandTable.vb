' Checks printer paper entries against a global paper list, and shifts table coordinates in an XML
' layout document after rows or columns are inserted. Print_verifyPaperName walks the printer
' nodes under a print property element. It skips those it does not verify, registers unknown names
' through AddNewPaper and stops with a warning when a known name has a different stored size.
' ExpandTable0 derives a start index from the table node and raises the maximum counters on that
' node and its children. It then shifts location attributes of matching canvas, form and cell
' nodes through composed XPath queries, and passes field expressions and print properties to
' ExpandTable0_cs and ExpandTable0_print. Option Compare Text makes string comparisons such as
' insertAt = gcBELOW ignore case.
Option Compare Text

Imports CommonTools
Imports CommonTools.ErrorControl
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing


Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "Const Definitions"

#End Region

#Region "Get data of Canvas and Page"
    '验证那些builtin或自定义的纸张是否与全局纸张列表一致
    '这样的设计是基于：控件的属性单独保存，同一个纸张将只有一个名字，在磁盘上后续的处理中，将只需要序号，而不需要名字了
    '这样的设计可以体现出不同用户可以定义不同的纸张名字，同时名字可能会长（200多的字符，浪费磁盘空间），但只要在一个文件中仅一个代码（序号）
    '来代表同一个名字（即使不同名，但用户的意思是一样的，代码一样，所以体现用户的输入风格），这样节省磁盘
    Private Function Print_verifyPaperName(ByVal oPrintProp As XmlElement) As Boolean
        Dim bExist As Boolean
        Dim axct As Integer
        Dim elPaper As XmlElement
        Dim oPrintrollers As XmlNodeList

        ' Each matched printer node is checked on its own; a node lacking the needed values is
        ' skipped rather than treated as failure.
        oPrintrollers = oPrintProp.SelectNodes(ESPropList.Printer)
        For Each elPaper In oPrintrollers
            Dim strPropVal, strH, strW As String
            strPropVal = Print_getPropVal(elPaper, cstCFENHMETAFILE, "", "", "")
            If String.IsNullOrEmpty(strPropVal) Then
                Continue For
            End If
            '打印的方式由windows自己判断,对于builtin的paper，不用验证名字和大小
            If Not (CInt(strPropVal) > 41 AndAlso CInt(strPropVal) <> 256) Then
                Continue For
            End If

            '这3个值如不存在，表示不打印，它是弥补打印的bug
            '对于自定义的纸张，需要grfPrint_Flag,物理大小
            strPropVal = Print_getPropVal(elPaper, esPropName.PropName_Orientation, "", "", "")
            ' strPropVal now holds the value read for PropName_Orientation, and that value is what
            ' is looked up in ghPaperName and passed to AddNewPaper as the name.
            If strPropVal = "" Then
                Continue For
            Else
                ' There is no Try in this method, so a width or height that CInt or CDbl cannot
                ' convert leaves the method by exception.
                strW = Print_getPropVal(elPaper, esPropName.PropName_PaperWidth, "", "", "")
                strH = Print_getPropVal(elPaper, esPropName.PropName_PaperHeight, "", "", "")
            End If

            bExist = ghPaperName.Contains(strPropVal)

            If Not bExist Then
                'call function to add new paper
                Call AddNewPaper(strPropVal, CInt(strW), CInt(strH))
            Else
                ' The index stored under a name is 1-based, hence axct - 1 into gaPaperSize.
                axct = ghPaperName.Item(strPropVal)
                ' Sizes are compared in stored units, while the message shows both pairs divided
                ' by 100: a stored width of 21000 displays as 210 in gcDISPLAYFORMAT1.
                If gaPaperSize(axct - 1).x <> CDbl(strW) OrElse gaPaperSize(axct - 1).y <> CDbl(strH) Then
                    Call EchoMsgInExcel(ErrorControl.GetErrMsg(ResourceControl.LoadResString(28623),
                        New Object() {strPropVal,
                            String.Format(ConstInf.gcDISPLAYFORMAT1, CDbl(strW) / 100) & gc18Spaces & "," & String.Format(ConstInf.gcDISPLAYFORMAT1, CDbl(strH) / 100),
                            String.Format(ConstInf.gcDISPLAYFORMAT1, gaPaperSize(axct - 1).x / 100) & gc18Spaces & "," & String.Format(ConstInf.gcDISPLAYFORMAT1, gaPaperSize(axct - 1).y / 100)}),
                        MessageBoxIcon.Exclamation)
                    ' Leaving here returns False, the Boolean default, so the first mismatch stops
                    ' the loop; papers added by earlier iterations stay registered.
                    Exit Function
                End If
            End If
        Next

        ' True is reached when every node was skipped, added or matched in size.
        Return True
    End Function

#End Region
#Region "Expand table"
    'printProp：传递当前算法库内的操作对象的属性，可以修改printer propList的属性，以与Global Page上修改同样的属性
    'insertRowNum:要插入的单元格（行，列）个数
    'insertAt:要插入的位置：Row, col, node的坐标上是相对Gloab Page的坐标

    Public Function ExpandTable0(ByRef tpRoot As XmlElement, ByRef tNode As XmlElement, ByRef printProp As XmlElement, ByVal insertRowNum As Integer, ByVal insertAt As String, ByRef insertBase As Integer) As Boolean
        ' Rtn stays False unless the whole Try body completes, so any exception gives a False
        ' result after being recorded in m_err.
        Dim Rtn As Boolean

        Dim begOri As Integer
        Dim endpos As Integer

        Dim tElement As XmlElement
        Dim cellElement As XmlElement
        Dim printrollers As XmlNodeList

        Dim tpID As Integer
        Dim tabName As String
        Dim beginIndex As Integer
        Dim insertIden As Integer


        Try
            '将插入方位的时候，使用那个具有插入方向的单元格序号来插入节点
            If insertAt = gcBELOW Then
                ' insertIden is the child layout type left unshifted below: 2 for gcBELOW, 1 for
                ' any other direction.
                insertIden = 2
            Else
                insertIden = 1
            End If

            ' Layout type 3 reads the anchor from the row-order and column-order child nodes;
            ' other layouts read it from the node's own row and column attributes.
            If tNode.GetAttribute(PROP_LAYOUTTYPE) = 3 Then
                '1:行，2：列的插入(取决于计算程序，对行1，列2组成的列表)
                begOri = CInt(tNode.SelectSingleNode(gcQRYROWORDER).Attributes.GetNamedItem(insertAt & gcLOCALMINI).Value)
                endpos = CInt(tNode.SelectSingleNode(gcQRYCOLORDER).Attributes.GetNamedItem(insertAt & gcLOCALMINI).Value)
            Else
                '补上插入位置后面的单元即可
                begOri = CInt(tNode.GetAttribute(insertAt & gcLOCALROW))
                endpos = CInt(tNode.GetAttribute(insertAt & gcLOCALCOL))
            End If

            tpID = CInt(tNode.GetAttribute(gcTABID))

            ' With no base from the caller, a negative count starts one past the current minimum
            ' and a positive count one before the current maximum. Example: insertBase 0,
            ' insertRowNum 2, maximum 10 gives beginIndex 9.
            If insertBase <= 0 Then

                '设置table的初始位置+1，考虑：table列号-1
                If insertRowNum < 0 Then
                    beginIndex = CInt(CDbl(tNode.GetAttribute(insertAt & gcLOCALMINI)) + 1)
                Else

                    '修改初始偏移量
                    beginIndex = CInt(CDbl(tNode.GetAttribute(insertAt & gcLOCALMAXI)) - 1)
                End If
            Else
                beginIndex = insertBase - 1
            End If
            ' The start is raised past the anchor, so it never falls on or before begOri: with
            ' begOri 12 and beginIndex 9, beginIndex becomes 13.
            If begOri >= beginIndex Then
                beginIndex = begOri + 1
            End If

            tabName = tNode.GetAttribute(gcTABNAME)

            '修改table的计数器的最后一个偏移
            tNode.SetAttribute(insertAt & gcLOCALMAXI, CDbl(tNode.GetAttribute(insertAt & gcLOCALMAXI)) + insertRowNum)

            '找到所有插入点之后的单元，修改偏移量
            For Each tElement In tNode.ChildNodes
                ' Children whose layout type equals insertIden keep their maximum; every other
                ' child is raised by insertRowNum.
                If CDbl(tElement.GetAttribute(PROP_LAYOUTTYPE)) = insertIden Then
                    Continue For
                End If

                tElement.SetAttribute(insertAt & gcLOCALMAXI, CDbl(tElement.GetAttribute(insertAt & gcLOCALMAXI)) + insertRowNum)
            Next

            '处理行、列、单元格后，处理文本表达式
            printrollers = tpRoot.SelectNodes(gcQRYCANVASONETAB1 & tpID & gcQRYCANVASONETAB1_1 & tabName & gcQRYFORMONETAB & insertAt & gcQRYBEGINAT & CStr(beginIndex) & gcQRYAFTERINSER_ROW)
            For Each tElement In printrollers
                tElement.SetAttribute(insertAt & gcLOCALROW, CDbl(tElement.GetAttribute(insertAt & gcLOCALROW)) + insertRowNum)
                tElement.SetAttribute(insertAt & gcLOCALCOL, CDbl(tElement.GetAttribute(insertAt & gcLOCALCOL)) + insertRowNum)
            Next

            ' 获取表格所有受影响的单元格
            printrollers = tpRoot.SelectNodes(gcQRYCANVASONETAB1 & tpID & gcQRYCANVASONETAB1_1 & tabName & gcQRYFORMONTAB & insertAt & gcQRYBEGINAT_1 & CStr(beginIndex) & gcQRYAFTERINSER_COL & insertAt & gcQRYBEGINAT_2 & CStr(beginIndex) & gcQRYAFTERINSER_COL_1)

            For Each tElement In printrollers
                tElement.SetAttribute(insertAt & gcLOCALCOL, CDbl(tElement.GetAttribute(insertAt & gcLOCALCOL)) + insertRowNum)
            Next

            '处理行、列、单元格后，处理文本表达式
            printrollers = tpRoot.SelectNodes(gcQRYCANVASONETAB1_2 & tpID & gcQRYCANVASONETAB1_2_1 & tabName & gcQRYFORMONCANVAS & insertAt & gcQRYBEGINAT & CStr(beginIndex) & gcQRYAFTERINSER_ROW)


            For Each tElement In printrollers
                tElement.SetAttribute(insertAt & gcLOCALROW, CDbl(tElement.GetAttribute(insertAt & gcLOCALROW)) + insertRowNum)
                tElement.SetAttribute(insertAt & gcLOCALCOL, CDbl(tElement.GetAttribute(insertAt & gcLOCALCOL)) + insertRowNum)
            Next

            '找到所有插入点之后的单元，修改单元起始偏移
            printrollers = tpRoot.SelectNodes(gcQRYCANVASONETAB1_2 & tpID & gcQRYCANVASONETAB1_2_1 & tabName & gcQRYFORMONCANVASMINI & insertAt & gcQRYBEGINAT_1 & CStr(beginIndex) & gcQRYAFTERINSER_COL & insertAt & gcQRYBEGINAT_2 & CStr(beginIndex) & gcQRYAFTERINSER_COL_1)

            For Each tElement In printrollers
                tElement.SetAttribute(insertAt & gcLOCALCOL, CDbl(tElement.GetAttribute(insertAt & gcLOCALCOL)) + insertRowNum)
            Next

            '处理单个单元格属性
            tElement = tpRoot.SelectSingleNode(gcQRYCANVASCELL & tabName & gcQRYSNGCELLL)
            tElement.SetAttribute(insertAt & gcLOCALROW, CDbl(tElement.GetAttribute(insertAt & gcLOCALROW)) + insertRowNum)

            ' Only gcBELOW and gcRIGHTER have per-cell updates; any other insertAt value skips
            ' both blocks.
            If insertAt = gcBELOW Then
                printrollers = tElement.SelectNodes(gcQRYSNGCELLROWS & CStr(beginIndex) & gcQRYAFTERINSER_ROW)
                '处理单元表达式
                For Each cellElement In printrollers
                    cellElement.SetAttribute(gcLOCALROW, CDbl(cellElement.GetAttribute(gcLOCALROW)) + insertRowNum)
                Next
                ' 处理列表达式
                printrollers = tElement.SelectNodes(gcQRYSNGCELLRANKS & CStr(beginIndex) & gcQRYAFTERINSER_RANK)

                '处理单元表达式
                For Each cellElement In printrollers
                    ' For downward insertion, rank entries shift gcLOCALMINI, while row entries
                    ' above shift gcLOCALROW.
                    cellElement.SetAttribute(gcLOCALMINI, CDbl(cellElement.GetAttribute(gcLOCALMINI)) + insertRowNum)
                Next
            End If

            If insertAt = gcRIGHTER Then
                ' For rightward insertion, column entries shift gcLOCALROW and rank entries shift
                ' gcLOCALMINIY instead of gcLOCALMINI.
                printrollers = tElement.SelectNodes(gcQRYSNGCELLCOLS & CStr(beginIndex) & gcQRYAFTERINSER_ROW)
                ' 处理单元表达式
                For Each cellElement In printrollers
                    cellElement.SetAttribute(gcLOCALROW, CDbl(cellElement.GetAttribute(gcLOCALROW)) + insertRowNum)
                Next
                ' 处理列表达式
                printrollers = tElement.SelectNodes(gcQRYSNGCELLCOLRANKS & CStr(beginIndex) & gcQRYAFTERINSER_RANK)


                ' 处理单元表达式
                For Each cellElement In printrollers
                    cellElement.SetAttribute(gcLOCALMINIY, CDbl(cellElement.GetAttribute(gcLOCALMINIY)) + insertRowNum)
                Next

            End If

            ''处理所有引用table单元的field表达式
            tElement = tpRoot.SelectSingleNode(gcQRYCANVASCELLFLDSTR & tabName & gcQRYCELLFLDSTR3)
            If Not IsNothing(tElement) Then
                ExpandTable0_cs(tElement, insertAt, tabName, beginIndex, insertRowNum, tpRoot)
            End If

            '4, 如果画板打印上同样表达是存在，画板的属性也需要修改
            If Not IsNothing(printProp) Then
                tElement = printProp.SelectSingleNode(str1bis & tabName & str2bis)
                If Not IsNothing(tElement) Then
                    '处理单元后，处理文本表达式
                    ExpandTable0_print(tElement, insertAt, tabName, beginIndex, insertRowNum)
                End If
            End If

            Rtn = True
            ' The start actually used is written back to insertBase, so passing it in again gives
            ' insertBase - 1, raised to begOri + 1 when not above begOri.
            insertBase = beginIndex
        Catch ex As Exception
            ' The error is recorded with code -1 and not rethrown; insertBase keeps its input
            ' value because the write-back is skipped.
            Call m_err.SetError(ex, -1)

        End Try

        Return Rtn

    End Function

#End Region

End Class
