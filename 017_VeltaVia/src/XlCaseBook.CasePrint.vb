' Turns the current case book into the XML pieces needed for printing. CasePrint first checks the
' book state and the printer. It then gets print properties and the cached template, strips the
' script and style nodes from the template and may expand static tables. It works on a clone of
' the template: it filters tables, cuts sheets, adjusts header and watermark properties, fills
' cell formulas and returns template, data, property and shape XML through ByRef arguments. The
' helpers cache the template in m_oTpRoot and the properties in m_oPrtPropRoot, and each one
' reuses m_oXml as its loading document.
Option Compare Text

Imports ESBaseControl
Imports ESMbCore12
Imports ESCore.WebRemoting
Imports ESMetadata
Imports ESMetadata.Elements
Imports ESMetadata.MetadataBase
Imports ESMetadata.Factories
Imports ESServices
Imports System.Drawing.Printing
Imports System.Xml
Imports ESDm
Imports ESCore.Organizational
Imports ESCore.TreeTable
Imports ESCore.FileFolderX
Imports ESCore.Attaching
Imports ESCore.Validating
Imports ESCore.Docking
Imports ESMbCore12.BaseClass

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Returns True only when every step completes; each early Exit Function or handled error
    ''' leaves the default False, and the ByRef outputs are then left as the caller passed them.
    ''' </summary>
    Friend Function CasePrint(ByVal options As String, ByRef tpXml As String, ByRef rcXml As String, ByRef propXml As String, ByRef shapeXml As String) As Boolean
        Dim root, printPropRoot As XmlElement
        Dim tmpRoot As XmlElement
        Dim tabId As Integer, i As Integer, tmpXml As String
        Dim tmpDom As XmlDocument
        Dim rngNodeSet1 As XmlNodeList, rngNode As XmlElement
        Dim nRow As Integer, nCol As Integer
        Dim propNode As XmlNode
        Dim printProp As System.Drawing.Printing.PrinterSettings
        Dim bShowHeader As Boolean, propNode1 As XmlNode

        Dim tmpDoc1 As XmlDocument
        Dim waterMark As ESWaterMarking
        Dim bWholeCase As Boolean
        Dim waterMarkingDoc As XmlDocument
        Dim cellFormula As Object
        Dim logicText As String
        Dim sWaterText As String = ""

        ' Any runtime error, including exceptions raised by the helpers below, jumps to ErrHandle,
        ' which reports it and ends with a False result.
        On Error GoTo ErrHandle
        '当前文档没有被创建

        If Not Me.m_bMakeweb Then
            Me.EchoMsgInExcel(ResourceControl.LoadResString(24615), MessageBoxIcon.Exclamation)
            Exit Function
        End If

        ' A new PrinterSettings describes the default printer, so IsValid is False when no usable
        ' printer is available and printing stops before any XML is built.
        printProp = New System.Drawing.Printing.PrinterSettings
        If Not printProp.IsValid Then
            Me.EchoMsgInExcel(ResourceControl.LoadResString(28616), MessageBoxIcon.Exclamation)
            Exit Function
        End If
        '1. 得到当前打印属性（或建立）
        printPropRoot = Tmp_refreshPrintProp()
        If Not Me.Print_verifyPaperName(printPropRoot) Then Exit Function


        '2. 得到模板
        '模板块为：report/body/tp
        tmpRoot = Me.GetTpRoot_()  '得到模板(XmlEleemtn)
        If tmpRoot Is Nothing Then
            Me.EchoMsgInExcel(ResourceControl.LoadResString(28617), MessageBoxIcon.Exclamation)
            Exit Function
        Else
            tmpDom = tmpRoot.OwnerDocument
        End If

        ' The cached template itself is trimmed, so the removals persist for later calls; on a
        ' repeat call the searches find nothing and nothing more is removed.
        Me.Print_cutTp_(tmpRoot)

        tabId = -1
        ' Only a third options field equal to "1" narrows printing to the current tab; otherwise
        ' tabId stays -1, meaning the whole case. Fewer than three fields makes the index fail and
        ' goes to ErrHandle.
        If Split(options, ConstSplit2)(2) = "1" Then
            tabId = Me.m_oOperator.CurrentTabId
        End If

        '4. 展开静态数据表
        If Me.m_bExpended Then
            ' Expansion runs before the clone below, so it also changes the cached template.
            If Not Me.Print_expandTp(tmpRoot, printPropRoot) Then Exit Function
        End If

        '5. 生成新模板：source
        '把tmpRoot克隆过来，再删掉不必要的（根据propName为NotNewRcTab）节点
        root = tmpRoot.CloneNode(True)
        ' The property root is prepared for tabId before the tab/sheet queries below select nodes
        ' with sn equal to that same id.
        Me.Print_getCasePrintProp(printPropRoot, tabId)  '命令行参数 tabId : -1 指整个案例,>0单个表

        tmpDoc1 = New XmlDocument

        ' tmpRoot is reused here as the loop variable. For each flagged table, ClearSelect works
        ' on the serialized clone, and reloading tmpDoc1 makes root point to the newest parse, so
        ' each later pass builds on the previous result.
        For Each tmpRoot In printPropRoot.SelectNodes("tab[@sn='" & CStr(tabId) & "']/sheet[@sn='" & CStr(tabId) & "']/NotNewRcTab")
            If Print_getPropVal(tmpRoot, ESPrintPropery.esp_notNewRcTab, "", "", 0) = 1 Then
                tmpXml = root.OuterXml
                Me.m_oOperator.ClearSelect(tmpXml, CInt(tmpRoot.GetAttribute("tb")))
                tmpDoc1.LoadXml(tmpXml)
                root = tmpDoc1.DocumentElement
            End If
        Next

        ' Writes each table's logic text into the t attribute of a "c" child, creating that child
        ' if it is missing; this lands in printPropRoot and so in propXml.
        For Each tmpRoot In printPropRoot.SelectNodes("tab[@sn='" & CStr(tabId) & "']/sheet[@sn='" & CStr(tabId) & "']/FLogic")
            logicText = Me.m_oOperator.GetTabLogic(CInt(tmpRoot.GetAttribute("tb")))
            propNode = tmpRoot.SelectSingleNode("c")
            If propNode Is Nothing Then
                propNode = tmpRoot.OwnerDocument.CreateElement("c")
                tmpRoot.AppendChild(propNode)
            End If
            CType(propNode, XmlElement).SetAttribute("t", logicText)

        Next

        ' Runs after the table filtering above, so sheets are cut from the reduced template.
        Me.Print_cutSheet(root, tabId)  '切页，建立source

        '6. 打印普通页眉页脚
        bShowHeader = False
        '命令行没有（包含）定制的页眉页脚定义
        rngNodeSet1 = printPropRoot.SelectNodes("tab[@sn='" & CStr(tabId) & "']/sheet[@sn='" & CStr(tabId) & "']/" & gaPrintPropName(ESPrintPropery.esp_header) & "[@t='0']")
        ' bShowHeader ends True only if at least one t='0' header exists and none of them has the
        ' default sType. For example, one default header plus one watermark header gives False.
        If rngNodeSet1.Count > 0 Then
            bShowHeader = True
            For Each rngNode In rngNodeSet1
                If rngNode.GetAttribute("sType") = ConstHeaderFooterDefault Then
                    bShowHeader = False
                    Exit For
                End If
            Next
        End If

        '6.1为打印报告建立水印
        waterMarkingDoc = New XmlDocument
        ' The watermark is fetched once and reused for every tab node below.
        waterMark = SimpleQry.GetWaterMarking("", 0)

        ' Per tab property node: a default header drops the custom header, a watermark header gets
        ' a watermark element if it lacks one, and a missing header also drops the custom header;
        ' any other sType is left unchanged.
        For Each rngNode In printPropRoot.SelectNodes(gc_sTabIdName)
            propNode = rngNode.SelectSingleNode(ConstNodeNameHeader)
            If Not propNode Is Nothing Then
                Select Case propNode.Attributes.GetNamedItem("sType").InnerText
                    Case ConstHeaderFooterDefault
                        propNode1 = rngNode.SelectSingleNode(ConstNodeNameCustomHeader)
                        If Not propNode1 Is Nothing Then
                            rngNode.RemoveChild(propNode1)
                        End If
                    Case ConstHeaderFooterWaterText '水印页眉
                        propNode1 = rngNode.SelectSingleNode(ConstNodeNameWatermark)
                        If propNode1 Is Nothing Then
                            If Not waterMark Is Nothing Then
                                ' The watermark is parsed into its own document and then imported,
                                ' because appending requires a node owned by the property
                                ' document; each import makes a new copy for that tab.
                                waterMarkingDoc.LoadXml(waterMark.ToXml())
                                rngNode.AppendChild(rngNode.OwnerDocument.ImportNode(waterMarkingDoc.DocumentElement, True))
                            End If
                        End If
                End Select
            Else '删除该节点
                propNode1 = rngNode.SelectSingleNode(ConstNodeNameCustomHeader)
                If Not propNode1 Is Nothing Then
                    rngNode.RemoveChild(propNode1)
                End If
            End If
        Next
        '输出数据在root
        '/*****非常数列设置：*****
        If Not bShowHeader Then
            ' Cell formulas and text are filled in only when no custom header is shown. The tab
            ' index comes from the sn of the range's parent sheet.
            rngNodeSet1 = root.SelectNodes("tab/sheet/" & gc_sPrintCellRangeName)
            For Each rngNode In rngNodeSet1
                i = CInt(rngNode.ParentNode.Attributes.GetNamedItem("sn").Value)
                nCol = CInt(rngNode.GetAttribute("c"))
                nRow = CInt(rngNode.GetAttribute("r"))

                ' sWaterText is declared once and shared by every iteration of this loop.
                cellFormula = Me.m_oOperator.GetCellXmlA(i, nCol, nRow, sWaterText)

                ' An error value from the lookup means the cell does not exist, so both attributes
                ' are blanked rather than left missing.
                If Not IsError(cellFormula) Then
                    rngNode.SetAttribute("formula", CStr(cellFormula))
                    rngNode.SetAttribute("text", sWaterText)
                Else
                    '根本没有该单元格
                    rngNode.SetAttribute("formula", "")
                    rngNode.SetAttribute("text", "")
                End If

            Next
        End If

        ' 处理静态数据
        rngNodeSet1 = root.SelectNodes(gc_sCaseTabName & ">0/" & gc_sCaseSheetName & ">0/" & gc_sPrintDataName)
        ' A single tab is selected when tabId is 0 or more; -1 selects every tab.
        If tabId > -1 Then
            rngNodeSet1 = root.SelectNodes("tab[@sn='" & CStr(tabId) & "']")
        Else
            rngNodeSet1 = root.SelectNodes("tab")
        End If
        tmpXml = String.Empty
        Me.GetData(tmpXml, rngNodeSet1)
        ' Empty data is replaced with the bare start and end markers, so rcXml always holds the
        ' data wrapper.
        If String.IsNullOrEmpty(tmpXml) Then tmpXml = gc_dataStart + gc_dataEnd

        tpXml = root.OuterXml

        rcXml = tmpXml
        propXml = printPropRoot.OuterXml


        If tabId = -1 Then
            bWholeCase = True
        Else
            bWholeCase = False
        End If
        ' The whole-case flag mirrors tabId = -1 and chooses which shapes are returned.
        shapeXml = Me.m_oOperator.GetCaseBookShapeXml(bWholeCase)
        AdjustShapeXml(shapeXml)

        CasePrint = True


' Cleanup ignores errors so that a failure here cannot re-enter the handler.
ExitL1:
        On Error Resume Next
        tmpDom = Nothing
        tmpDoc1 = Nothing
        Exit Function

ErrHandle:
        ' Resume ExitL1 sends control through the shared cleanup; CasePrint is never set to True
        ' on this path.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "CasePrint", True)
        Resume ExitL1
    End Function

    '得到模板, 读库(ESMB表)
    Private Function GetTpRoot_() As XmlElement
        Dim rs As cTmpRepo
        Dim xml As String = ""
        Dim oElement As XmlElement
        Dim htmlRoot As XmlElement

        ' The template is loaded from the repository only on the first call and cached afterward.
        ' Empty content raises error 28618, the abort marker and unparsable XML raise error -1,
        ' and the result is a report body element holding the template element followed by the
        ' tabs XML.
        If Not Me.m_oTpRoot Is Nothing Then
            GetTpRoot_ = Me.m_oTpRoot
        Else
            rs = New cTmpRepo
            rs.Connect(g_newConnState, "", "")
            xml = rs.GetCss(Me.m_sRtId)

            If Len(xml) = 0 Then ErrorControl.RaiseError(28618)
            If xml = ConstLoadTemplateAborted Then Err.Raise(-1, , "报表模板加载已取消")

            Try
                Me.m_oXml.LoadXml(xml)
            Catch ex As Exception
                Err.Raise(-1, , "报表模板非XML格式：" & ex.Message)
            End Try

            oElement = Me.m_oXml.DocumentElement
            Me.m_oTpRoot = Me.m_oXml.CreateElement(gc_sReportBodyName)
            ' AppendChild moves the loaded element out of m_oXml's document under the new body
            ' element. That body element was never added to the document, so the next LoadXml,
            ' which replaces m_oXml's content, does not affect it.
            Me.m_oTpRoot.AppendChild(oElement) '将模板加到根节点

            '增加tabs节点
            Me.m_oXml.LoadXml(Me.m_oTabs.GenerateXML(False, "", "", Nothing))
            htmlRoot = Me.m_oXml.DocumentElement
            Me.m_oTpRoot.AppendChild(htmlRoot)

            GetTpRoot_ = Me.m_oTpRoot

        End If
    End Function

    ''' <summary>
    ''' Merges the sheets' current page setup into the cached print properties. Each child of a
    ''' sheet node becomes one property with its name and val1 value for that sheet's sn, which
    ''' PopulateRTPrintProp then applies to the property root.
    ''' </summary>
    Private Function Tmp_refreshPrintProp() As XmlElement
        Dim bFound As Boolean
        Dim sheetsRoot As XmlElement
        Dim sheetProp As New ESSheetProp
        On Error GoTo ErrHandle
        Dim propNode As XmlElement
        Dim prtPropRoot As XmlElement = Me.GetPrtPropRoot_()
        Dim sheetNode As XmlElement
        Dim setupXml As String = Me.m_oOperator.GetSheetsPageSetupXml()

        ' Empty page setup XML leaves the properties exactly as they were loaded.
        If Len(setupXml) <> 0 Then
            Me.m_oXml.LoadXml(setupXml)
            ' The parsed setup is also kept in m_oSheetsPageSetup.
            Me.m_oSheetsPageSetup = Me.m_oXml.DocumentElement
            sheetsRoot = Me.m_oSheetsPageSetup
            For Each sheetNode In sheetsRoot.ChildNodes
                bFound = False
                sheetProp.PropType = 0
                sheetProp.RtId = Me.m_sRtId
                sheetProp.Sh = CInt(sheetNode.GetAttribute("sn"))
                For Each propNode In sheetNode.ChildNodes
                    sheetProp.Reset()
                    sheetProp.PropName = propNode.Name
                    sheetProp.PropValue1 = propNode.GetAttribute("val1")
                    PopulateRTPrintProp(prtPropRoot, sheetProp)
                Next
            Next
        End If

ExitL1:
        ' The property root is returned on the error path as well, so callers receive whatever was
        ' merged before the failure.
        Tmp_refreshPrintProp = prtPropRoot
        On Error Resume Next
        sheetProp = Nothing
        Exit Function

ErrHandle:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "Tmp_refreshPrintProp", True)
        Resume ExitL1
    End Function

    Private Function GetPrtPropRoot_() As XmlElement
        ' The property repository is connected and loaded only on the first call; later calls
        ' return the same cached element, including any changes made to it earlier.
        If Not Me.m_oPrtPropRoot Is Nothing Then
            GetPrtPropRoot_ = Me.m_oPrtPropRoot
        Else
            Me.m_oPrtPropRepo = New ESSheetPropRepo
            Me.m_oPrtPropRepo.Connect(g_newConnState, "", "")
            Me.m_oPrtPropRepo.Init(Me.m_sRtId, 0)
            Me.m_oPrtPropRepo.Load()
            Me.m_oXml.LoadXml(Me.m_oPrtPropRepo.Prop())
            Me.m_oPrtPropRoot = Me.m_oXml.DocumentElement
            GetPrtPropRoot_ = Me.m_oPrtPropRoot
        End If
    End Function

    ''' <summary>
    ''' Removes the js, css, script and styles children of the template's tp node, each one only if
    ''' it is present.
    ''' </summary>
    Private Sub Print_cutTp_(ByRef tpRoot As XmlElement)
        Dim childNode As XmlElement
        Dim tpNode As XmlElement = CType(tpRoot.SelectSingleNode("tp"), XmlElement)

        childNode = CType(tpNode.SelectSingleNode("js"), XmlElement)
        If Not childNode Is Nothing Then
            tpNode.RemoveChild(childNode)
        End If
        childNode = CType(tpNode.SelectSingleNode("css"), XmlElement)
        If Not childNode Is Nothing Then
            tpNode.RemoveChild(childNode)
        End If
        childNode = CType(tpNode.SelectSingleNode("script"), XmlElement)
        If Not childNode Is Nothing Then
            tpNode.RemoveChild(childNode)
        End If
        childNode = CType(tpNode.SelectSingleNode("styles"), XmlElement)
        If Not childNode Is Nothing Then
            tpNode.RemoveChild(childNode)
        End If
    End Sub

    ''' <summary>
    ''' Tables with style 2 grow by rows, style 3 by columns and style 4 by both, using the table
    ''' keyed with "_x". The growth is the live range end minus the template end; for example, a
    ''' template r2 of 10 and a live r2 of 14 expand by 4 rows, and a difference of 0 skips the
    ''' expansion.
    ''' </summary>
    Private Function Print_expandTp(ByVal tpRoot As XmlElement, ByVal printProp As XmlElement) As Boolean
        Dim nExpand As Integer
        Dim tabNodes As XmlNodeList = tpRoot.SelectNodes("tab[@style>" & 1 & "]")
        Dim tabNode As XmlElement
        Dim xlTab As XlTable

        For Each tabNode In tabNodes
            xlTab = Me.m_oXlTabs.Item("t" & tabNode.GetAttribute("id"))
            Select Case tabNode.GetAttribute("style")
                Case "2"
                    nExpand = CInt(xlTab.Rng.r2 - CDbl(tabNode.GetAttribute("r2")))
                    If nExpand <> 0 Then
                        Me.ExpandTable0(tpRoot, tabNode, printProp, nExpand, "r", 0)
                    End If
                Case "3"
                    nExpand = CInt(xlTab.Rng.c2 - CDbl(tabNode.GetAttribute("c2")))
                    If nExpand <> 0 Then
                        Me.ExpandTable0(tpRoot, tabNode, printProp, nExpand, "c", 0)
                    End If
                Case "4"
                    xlTab = Me.m_oXlTabs.Item("t" & tabNode.GetAttribute("id") & "_x")
                    nExpand = CInt(xlTab.Rng.r2 - CDbl(tabNode.GetAttribute("r2")))
                    If nExpand <> 0 Then
                        Me.ExpandTable0(tpRoot, tabNode, printProp, nExpand, "r", 0)
                    End If
                    nExpand = CInt(xlTab.Rng.c2 - CDbl(tabNode.GetAttribute("c2")))
                    If nExpand <> 0 Then
                        Me.ExpandTable0(tpRoot, tabNode, printProp, nExpand, "c", 0)
                    End If
            End Select
        Next

        ' Reaching the end of the loop is the only way this function returns True.
        Print_expandTp = True
        Exit Function

ErrHandle:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "Print_expandTp", True)
        Resume ExitL1
ExitL1:
    End Function

End Class
