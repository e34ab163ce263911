' Builds the four XML strings a print run needs: the sheet data (gxml), the shared table relations
' (sxml), the page setup with watermarks (cssall) and the shape list (shapexml). PrintCase drives
' everything. It first gets the page setup from GetPageSetup, which merges the calculation
' engine's page setup into the sheet properties cached by GetSheetProps. It then gets the template
' from GetTemplate2, which is cached in _configNode. Next it checks paper sizes, strips web-only
' sections, optionally expands tables, and works on a deep copy of the template. The loaders share
' one XmlDocument (bls) and keep a reference to the element they loaded, because the next LoadXml
' on that document replaces its content.
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Xml

Partial Friend Class AttachmentManager
    Inherits BookBase

    ''' <summary>
    ''' When True, PrintCase calls ExpandRows on the template before copying it, so shifted cells
    ''' appear in the printed data.
    ''' </summary>
    Private box As Boolean

    '打印
    Friend Function PrintCase(ByVal sId As String, ByRef gxml As String, ByRef sxml As String, ByRef cssall As String, ByRef shapexml As String) As Boolean
        ' True only when no single sheet was chosen (shId = -1); it is passed to GetShapeXml.
        Dim fullPrint As Boolean
        Dim cellText As String = ""
        ' Any runtime error below jumps to ErrHandle, is reported, and leaves the result False
        ' because PrintCase is set True only at the very end.
        On Error GoTo ErrHandle

        ' Each early Exit Function returns False after showing its own message.
        If Me._isAutoRefresh = False Then
            Me.EchoMsgInExcel(ResourceText.GetText(24615), MessageBoxIcon.Exclamation) '"打印失败：未找到系统中的表单！"
            Exit Function
        End If

        Dim p As PrinterSettings = New PrinterSettings
        If Not p.IsValid Then
            Me.EchoMsgInExcel(ResourceText.GetText(28616), MessageBoxIcon.Exclamation) '"打印失败：未安装有效的打印机！"
            Exit Function
        End If
        Dim tp As XmlElement = Me.GetPageSetup()
        ' CheckPaperSizes shows its own message on a mismatch, so none is shown here.
        If Me.CheckPaperSizes(tp) = False Then
            Exit Function
        End If
        Dim et As XmlElement = Me.GetTemplate2()
        If et Is Nothing Then
            Me.EchoMsgInExcel(ResourceText.GetText(28617), MessageBoxIcon.Exclamation) '"打印失败：没有指定表单打印内容！"
            Exit Function
        End If

        Dim printDoc As XmlDocument = et.OwnerDocument
        ' et is the cached _configNode itself, so the removed sections stay removed for later
        ' calls on this instance.
        Me.RemoveWebSections(et)
        Dim shId As Integer = -1
        ' sId is comma separated, and a third field of "1" limits printing to the active sheet.
        ' For example, "x,y,1" gives shId = activeSheetId, while "x,y,0" leaves -1, meaning all
        ' sheets.
        Dim ss() As String = Split(sId, ",", , CompareMethod.Binary)
        If ss(2) = "1" Then
            shId = CalcEngine.activeSheetId
        End If

        If Me.box Then
            '缩放单元格列宽
            If Me.ExpandRows(et, tp) = False Then
                Exit Function
            End If
        End If
        ' The deep copy is taken after RemoveWebSections and ExpandRows have already changed et,
        ' so it includes those edits.
        Dim expCs As XmlElement = DirectCast(et.CloneNode(True), XmlElement)

        Me.WritePrintAreas(tp, shId)
        Dim objXML As XmlDocument = New XmlDocument
        ' The predicate becomes a literal comparison: with shId -1 it reads "-1=-1 or ..." and
        ' matches every sheet; with shId 3 it reads "3=-1 or @sh='3'" and matches only sheet 3.
        Dim tsList As XmlNodeList = tp.SelectNodes("RT/Sheet[(" & shId & "=-1 or @sh='" & shId & "')]")
        For Each ts As XmlElement In tsList
            ' Only sheets whose row/column-size property equals 1 are touched. Each pass
            ' serializes the latest expCs, so changes from several sheets accumulate, and objXML
            ' is reloaded each time so expCs points at the new root.
            If CDbl(XmlNames.Print_getPropVal(ts, XmlNames.dk.RowColSize, "", "", "0")) = 1 Then
                Dim strXml As String = expCs.OuterXml
                CalcEngine.GetRowColSize(strXml, CInt(ts.GetAttribute("sh")))
                objXML.LoadXml(strXml)
                expCs = objXML.DocumentElement
            End If
        Next

        '添加HPageBreaks
        Dim tssList As XmlNodeList = tp.SelectNodes("RT/Sheet[(" & shId & "=-1 or @sh='" & shId & "')]")
        For Each sheet As XmlElement In tssList
            Dim sh As Integer = CInt(sheet.GetAttribute("sh"))
            Dim sHPB As String = CalcEngine.GetPageBreaks(sh)
            '即使sHPB为空也要保存
            Dim xn As XmlNode = sheet.SelectSingleNode("./PageBreaks")
            ' The PageBreaks element is created once per sheet and reused on later calls, so the
            ' attribute is overwritten rather than duplicated.
            If xn Is Nothing Then
                xn = sheet.OwnerDocument.CreateElement("PageBreaks")
                sheet.AppendChild(xn)
            End If
            Dim xe As XmlElement = CType(xn, XmlElement)
            xe.SetAttribute("HPageBreaks", sHPB)
        Next

        Me.RemoveHiddenSheetReferences(expCs, shId)

        Dim waterMarkingEnabled As Boolean = False

        Dim xp As XmlNodeList

        '系统参数watermarkingenabled
        Dim tnList As XmlNodeList = tp.SelectNodes("RT/Sheet/Prop[(" & shId & "=-1 or ../@sh='" & shId & "') and @PropName='" & XmlNames.bjn(18) & "']")
        ' The flag turns on if the property exists on any matched sheet and turns off if any of
        ' them has PropValue1 "0". For example, values 2 and 0 give False.
        If tnList.Count > 0 Then
            '系统中存在此配置项
            waterMarkingEnabled = True
            For Each tn As XmlElement In tnList
                If tn.GetAttribute("PropValue1") = "0" Then
                    waterMarkingEnabled = False
                    Exit For
                End If
            Next
        End If

        Dim expDoc As XmlDocument = New XmlDocument

        Dim eWaterMarking As ESWaterMarking
        ' This may be Nothing, which the "2" case checks before using it.
        eWaterMarking = ec.chj("", 0)

        ' This pass covers every sheet regardless of shId.
        xp = tp.SelectNodes("RT/Sheet")
        Dim xnd As XmlNode
        For i As Integer = 0 To xp.Count - 1
            Dim tElement As XmlElement
            tElement = xp.Item(i)
            xnd = tElement.SelectSingleNode("Prop[@PropName='watermarkingenabled']")
            If xnd IsNot Nothing Then
                '导出时水印的处理：当系统参数不打开时，清除所有水印。否则若开始了水印，就导出水印。
                Select Case xnd.Attributes.GetNamedItem("PropValue1").InnerText
                    Case "0"
                        '去掉水印
                        Dim xeMark As XmlNode
                        xeMark = tElement.SelectSingleNode("WaterMarking")
                        If xeMark IsNot Nothing Then
                            tElement.RemoveChild(xeMark)
                        End If
                    Case "2"
                        '导出水印
                        Dim xeMark As XmlNode
                        xeMark = tElement.SelectSingleNode("WaterMarking")
                        If xeMark Is Nothing Then
                            If Not eWaterMarking Is Nothing Then
                                ' ImportNode is required because expDoc is a separate document
                                ' from the page setup.
                                expDoc.LoadXml(eWaterMarking.ToXml(False))
                                tElement.AppendChild(tElement.OwnerDocument.ImportNode(expDoc.DocumentElement, True))
                            End If
                        End If
                End Select
            Else
                Dim xeMark As XmlNode
                xeMark = tElement.SelectSingleNode("WaterMarking")
                If xeMark IsNot Nothing Then
                    tElement.RemoveChild(xeMark)
                End If
            End If

        Next

        ' Re-reads each matched cell from the engine using the parent cssh's i attribute as the
        ' sheet and r1/c1 as the position. The engine fills cellText by reference. An error value
        ' blanks both v and txt.
        If waterMarkingEnabled = False Then
            '取消所有字体缩小
            xp = expCs.SelectNodes("WebContent/cs/cssh/c[(not(@inf) or @inf=0) and @fs=1 ]")
            For Each xe As XmlElement In xp
                Dim sus As Integer = CInt(xe.ParentNode.Attributes.GetNamedItem("i").Value)
                Dim r1 As Integer = CInt(xe.GetAttribute("r1"))
                Dim c1 As Integer = CInt(xe.GetAttribute("c1"))
                Dim val As Object
                val = CalcEngine.GetCellVal(sus, r1, c1, cellText)
                If Not IsError(val) Then
                    xe.SetAttribute("v", CStr(val))
                    xe.SetAttribute("txt", cellText)
                Else
                    xe.SetAttribute("v", "")
                    xe.SetAttribute("txt", "")
                End If
            Next
        End If

        '添加共享函数的定义 ---目前无共享函数
        '查询多表关系
        xp = expCs.SelectNodes("WebContent/cs/cssh/c[(not(@inf) or @inf=0) and @fs=1 ]")
        '只导出所指定表单的共享关系
        If shId > -1 Then
            xp = expCs.SelectNodes("ts/t[@sh=" & shId & "]")
        Else
            xp = expCs.SelectNodes("ts/t")
        End If
        Dim sXMLDef As String = String.Empty
        If Me.MergeTabData(sXMLDef, xp) Then
        End If
        ' A fallback root is needed so the LoadXml below always has a document element.
        If String.IsNullOrEmpty(sXMLDef) Then
            sXMLDef = "<d/>"
        End If
        gxml = expCs.OuterXml
        sxml = sXMLDef
        '打印信息
        Dim usrInfo As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        ' usrInfo keys become <key> placeholders in watermark text.
        AppState.SessionManager.getUserInfo(usrInfo, AppState.ConnState.loginInfo.userId, True)
        '处理水印
        Dim xdocMd As XmlDocument = New XmlDocument '包含替换变量的定义的xml
        xdocMd.LoadXml(sXMLDef)
        xp = tp.SelectNodes("RT/Sheet")
        For i As Integer = 0 To xp.Count - 1
            Dim tElement As XmlElement
            tElement = xp.Item(i)
            xnd = tElement.SelectSingleNode("WaterMarking")
            If xnd IsNot Nothing Then
                Dim strWChar As String = PubFunc.getNodeAttr(CType(xnd, XmlElement), "word", "")
                If String.IsNullOrEmpty(strWChar) = False Then
                    '存在水印文本
                    '1. 用户对象
                    For Each skey As String In usrInfo.Keys
                        ' For example, a word of "By <k>" with usrInfo("k") = "Ann" becomes "By
                        ' Ann".
                        strWChar = strWChar.Replace("<" & skey & ">", usrInfo(skey).ToString)
                    Next
                    '2. 报表字段
                    Dim tbf As XlTable
                    For Each tbf In Me._tables
                        ' Only cross-tab tables supply field placeholders.
                        If tbf.Style <> CESEnum_TabStyle.tsCrossTab Then
                            Continue For
                        End If
                        Dim ifd As XlField
                        For j As Integer = 1 To tbf.FieldCount
                            ifd = tbf(j)
                            Dim f As String = "T" & tbf.TabId & ".F" & ifd.fldId
                            f = "<" & f & ">"
                            ' A placeholder such as <T2.F5> takes the txt of the first f[@i='5']
                            ' under t[@i='2']/r. If no such node exists, the placeholder text is
                            ' left unchanged.
                            Dim rn As XmlElement = xdocMd.DocumentElement.SelectSingleNode("t[@i='" & tbf.TabId & "']/r/f[@i='" & ifd.fldId & "']")
                            If rn Is Nothing Then
                                Continue For
                            End If
                            strWChar = strWChar.Replace(f, PubFunc.getNodeAttr(rn, "txt", ""))
                        Next
                    Next
                    CType(xnd, XmlElement).SetAttribute("word", strWChar)
                End If
            End If
        Next

        ' This is serialized after the watermark substitution so cssall carries the final text.
        cssall = tp.OuterXml

        '获取冲印区控件的信息
        If shId = -1 Then
            fullPrint = True
        Else
            fullPrint = False
        End If
        shapexml = CalcEngine.GetShapeXml(fullPrint)
        Me.ReplacePictureHandles(shapexml)

        PrintCase = True

ExitHandle:
        ' Cleanup runs on both the success path and the error path, and errors during it are
        ' ignored.
        On Error Resume Next
        printDoc = Nothing
        objXML = Nothing

        Exit Function

ErrHandle:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description,
                                                "CasePrint", True, False)
        ' Resume clears the error and continues to the shared cleanup.
        Resume ExitHandle
    End Function

    ''' <summary>
    ''' Returns the cached _configNode when it exists. Otherwise it builds a "tp" element holding
    ''' the repository's CSS root followed by the generated root, both owned by bls. Errors raised
    ''' here are not handled locally and propagate to the caller's handler. An empty CSS string
    ''' raises error 28618, and a value of "a" or unparsable XML raises -1, with the parser message
    ''' appended for unparsable XML.
    ''' </summary>
    Private Function GetTemplate2() As XmlElement
        If Me._configNode Is Nothing = False Then
            Return Me._configNode
        End If
        Dim rp As cTmpRepo

        rp = New cTmpRepo
        rp.Connect(AppState.ConnState, "", "")
        Dim strXML As String
        Dim tm As XmlElement
        Dim cs As XmlElement
        strXML = rp.GetCss(Me.bla, False)
        If Len(strXML) = 0 Then
            ErrorControl.RaiseError(28618, "") '"刷新失败：表单中的内容已销毁。"
        End If
        If strXML = "a" Then
            Err.Raise(-1, , "web 格式有误 (-2)。")
        End If
        Try
            Me.bls.LoadXml(strXML)
        Catch ex As Exception
            Err.Raise(-1, , "web 格式有误 (-3), " & ex.Message)
        End Try
        cs = Me.bls.DocumentElement
        Me._configNode = Me.bls.CreateElement("tp")
        ' Moving the document element into the detached "tp" element keeps it alive when bls is
        ' reloaded on the next line.
        Me._configNode.AppendChild(cs)

        Me.bls.LoadXml(Me.bln.GenerateXML(False, "", "", Nothing))
        tm = Me.bls.DocumentElement
        Me._configNode.AppendChild(tm)
        Return Me._configNode
    End Function

    ''' <summary>
    ''' Starts from the sheet properties returned by GetSheetProps. Each child of the engine's
    ''' page-setup root is a sheet identified by its i attribute, and each of that sheet's child
    ''' elements is a property named by the element with its value in v. Every such pair is passed
    ''' with rtcs to ArrayHelper.bje. If the engine returns nothing, rtcs is returned unchanged. On
    ''' an error, the error is reported and whatever rtcs holds is still returned.
    ''' </summary>
    Private Function GetPageSetup() As XmlElement
        Dim sp As XmlElement
        Dim sxml As String
        Dim bHasCs As Boolean
        Dim rtp As XmlElement
        Dim xe As XmlElement
        Dim gsp As New ESSheetProp
        On Error GoTo ErrHandle

        Dim rtcs As XmlElement = Me.GetSheetProps()

        sxml = CalcEngine.Print_GetPageSetup()
        If Len(sxml) = 0 Then
            GoTo ExitHandle
        End If
        Me.bls.LoadXml(sxml)
        Me.blm = Me.bls.DocumentElement
        rtp = Me.blm
        For Each sp In rtp.ChildNodes
            bHasCs = False
            ' PropType, RtId and Sh are set once per sheet, while Reset, PropName and PropValue1
            ' are applied per property on the shared gsp object.
            gsp.PropType = 0
            gsp.RtId = Me.bla
            gsp.Sh = CInt(sp.GetAttribute("i"))
            For Each xe In sp.ChildNodes
                gsp.Reset()
                gsp.PropName = xe.Name
                gsp.PropValue1 = xe.GetAttribute("v")
                ArrayHelper.bje(rtcs, gsp)
            Next
        Next
ExitHandle:
        GetPageSetup = rtcs
        On Error Resume Next
        gsp = Nothing
        Exit Function

ErrHandle:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description,
                                                "print", True, False)
        Resume ExitHandle
    End Function

    ''' <summary>
    ''' Loads once through ESSheetPropRepo and caches the root in blk, so later calls return the
    ''' same element with any edits made to it.
    ''' </summary>
    Private Function GetSheetProps() As XmlElement
        If Me.blk Is Nothing = False Then
            GetSheetProps = Me.blk
            Exit Function
        End If
        Me.bll = New ESSheetPropRepo
        Me.bll.Connect(AppState.ConnState, "", "")
        '获取所有打印插入点的配置
        Me.bll.Init(Me.bla, 0)
        Me.bll.Load(False)
        '整理成一个大的XML
        Me.bls.LoadXml(Me.bll.Prop)
        Me.blk = Me.bls.DocumentElement
        Return Me.blk
    End Function


    '清楚不打印的节点
    Private Sub RemoveWebSections(ByRef et As XmlElement)
        Dim xp As XmlElement
        Dim ce As XmlElement

        ce = et.SelectSingleNode("WebContent")
        xp = ce.SelectSingleNode("fs")
        If xp Is Nothing = False Then
            ce.RemoveChild(xp)
        End If
        xp = ce.SelectSingleNode("sts")
        If xp Is Nothing = False Then
            ce.RemoveChild(xp)
        End If
        xp = ce.SelectSingleNode("charts")
        If xp Is Nothing = False Then
            ce.RemoveChild(xp)
        End If
        xp = ce.SelectSingleNode("fcsall")
        If xp Is Nothing = False Then
            ce.RemoveChild(xp)
        End If
    End Sub

    ''' <summary>
    ''' For each table node whose s attribute is not 1, compares the table's current range end with
    ''' the stored r2/c2 and shifts the following cells by the difference. For example, Rng.r2 = 20
    ''' and r2 = "15" gives inc = 5, and ShiftSheetCells is called with "r". Returns False after
    ''' reporting any error.
    ''' </summary>
    Private Function ExpandRows(ByVal et As XmlElement, ByVal tp As XmlElement) As Boolean
        On Error GoTo ErrHandle
        Dim xp As XmlNodeList
        Dim xe As XmlElement
        Dim tb As XlTable
        Dim inc As Integer
        xp = et.SelectNodes("ts/t[@s!=1]")
        For Each xe In xp
            tb = Me._tables.Item("T" & xe.GetAttribute("i"))
            Select Case xe.GetAttribute("s")
                Case "2"
                    inc = tb.Rng.r2 - CDbl(xe.GetAttribute("r2"))
                    ' Any nonzero difference, including a negative one, triggers a shift; zero
                    ' skips the call.
                    If inc Then
                        Me.ShiftSheetCells(et, xe, tp, inc, "r", 0)
                    End If
                Case "3"
                    inc = tb.Rng.c2 - CDbl(xe.GetAttribute("c2"))
                    If inc Then
                        Me.ShiftSheetCells(et, xe, tp, inc, "c", 0)
                    End If
                ' Type 4 uses the "_0" table for both the row shift and the column shift.
                Case "4"
                    '维度列
                    tb = Me._tables.Item("T" & xe.GetAttribute("i") & "_0")
                    inc = tb.Rng.r2 - CDbl(xe.GetAttribute("r2"))
                    If inc Then
                        Me.ShiftSheetCells(et, xe, tp, inc, "r", 0)
                    End If
                    '数据
                    inc = tb.Rng.c2 - CDbl(xe.GetAttribute("c2"))
                    If inc Then
                        Me.ShiftSheetCells(et, xe, tp, inc, "c", 0)
                    End If
            End Select
        Next
        ExpandRows = True
ExitHandle:
        Exit Function
ErrHandle:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description,
                                                "expand report", True, False)
        Resume ExitHandle
    End Function

    '检查表单内的表，是否与定义的大小是一致的
    Private Function CheckPaperSizes(ByVal tp As XmlElement) As Boolean
        Dim xp As XmlNodeList
        Dim ts As XmlElement
        Dim tbname As String
        Dim cw As String
        Dim ch As String
        Dim bHasKey As Boolean
        Dim ShtIdx As Integer
        xp = tp.SelectNodes("RT/Sheet")
        For Each ts In xp
            tbname = XmlNames.Print_getPropVal(ts, XmlNames.dk.PaperSize, "", "", "")
            If String.IsNullOrEmpty(tbname) Then
                Continue For
            End If
            If CInt(tbname) <= 41 Then
                Continue For
            End If
            If CInt(tbname) = 256 Then
                Continue For
            End If
            tbname = XmlNames.Print_getPropVal(ts, XmlNames.dk.PaperName, "", "", "")
            If tbname = "" Then
                Continue For
            End If
            cw = XmlNames.Print_getPropVal(ts, XmlNames.dk.PaperWidth, "", "", "")
            ch = XmlNames.Print_getPropVal(ts, XmlNames.dk.PaperHeight, "", "", "")
            bHasKey = XmlNames.ghPaperName.Contains(tbname)
            If bHasKey = False Then
                XmlNames.AddNewPaper(tbname, CInt(cw), CInt(ch))
            Else
                ' ghPaperName maps a name to a 1-based position, hence the -1 when indexing
                ' gaPaperSize.
                ShtIdx = CInt(XmlNames.ghPaperName(tbname))
                If XmlNames.gaPaperSize(ShtIdx - 1).x <> CDbl(cw) OrElse XmlNames.gaPaperSize(ShtIdx - 1).y <> CDbl(ch) Then
                    '大小不一样
                    Me.EchoMsgInExcel(ErrorControl.GetErrMsg(ResourceText.GetText(28623), tbname, String.Format("{0:######0.00}", CDbl(cw) / 100) & "cm x " & String.Format("{0:######0.00}", CDbl(ch) / 100) & "cm", String.Format("{0:######0.00}", XmlNames.gaPaperSize(ShtIdx - 1).x / 100) & "cm x " & String.Format("{0:######0.00}", XmlNames.gaPaperSize(ShtIdx - 1).y / 100) & "cm"), MessageBoxIcon.Exclamation)
                    ' Sizes are divided by 100 for display, so a width of 2100 is shown as
                    ' "21.00cm". The first mismatch stops the check and returns False.
                    Exit Function
                End If
            End If
        Next
        Return True
    End Function

End Class
