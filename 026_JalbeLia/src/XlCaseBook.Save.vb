' Saves a case workbook locally and to the server, and builds the XML that the case print path
' sends on. Save writes the book through m_oOperator and copies the saved file once per mail rule
' into the work directory. It then puts back the protection state it found, calls the server save
' and writes any returned data back into the book. Errors go into m_err, and a cleanup block after
' tagReturn undoes whatever step an error interrupted. CasePrint takes the template root that
' GetTpRoot_ builds and caches in m_oTpRoot, works on a deep clone of it, and returns template,
' record, property and shape XML through its ByRef arguments. GetAcl fills permission flags such
' as m_bSaveLocal, which Save reads when it decides whether to lift protection.
Imports System.Collections.Generic
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.IO
Imports System.Runtime.InteropServices
Imports ADODB
Imports CLDBCommon
Imports common2
Imports CoESDBWrapper
Imports ESSSService

Partial Class XlCaseBook
    Inherits XlBook


    ''' <summary>
    ''' Returns True only when the book save and the optional server save both finish. Any error
    ''' jumps to errH, is recorded in m_err and resumes at tagReturn, so the function returns False
    ''' and cleanup still runs. cancel is set True when the book was saved under a path other than
    ''' its current one.
    ''' </summary>
    Friend Function Save(ByVal temporary As Boolean, ByVal sNextWfts As String, _
            ByRef sFileName As String, Optional ByRef sPrompt As String = "", _
            Optional ByRef openIds As String = "", _
            Optional ByRef reSaveRcIds As String = "", Optional ByRef wiIds As String = "", _
            Optional ByRef cancel As Boolean = False, Optional ByVal updStack As ESShareDocUpdStack = Nothing) As Boolean
        ' Records that this call removed protection, so the restore steps know to protect the book
        ' again.
        Dim bUnProtected As Boolean = False
        On Error GoTo errH
        m_err.Reset()
        Dim oRuleInsDT As cRuleInsDT
        Dim i As Integer
        Dim SaveRuleFileName As String
        Dim ext As String
        Dim dotPos As Integer
        Dim currentFullName As String
        Dim needActive As Boolean
        Dim sXml As String = ""
        ' ruleOpened and protRestored tell the cleanup after tagReturn which steps an error cut
        ' short.
        Dim ruleOpened As Boolean = False
        Dim protRestored As Boolean = False

        Dim dir As String = DBHelper.GetKKWkDir(g_newConnState, m_sKk)
        ' And binds tighter than Or, so this reads as (save-local right And LocalUnprotect And a
        ' name given) Or SaveFile.
        If (m_bSaveLocal And m_oTmpProp.LocalUnprotect And sFileName <> "" Or m_oTmpProp.SaveFile) Then
            UnProtectBook(True)
            bUnProtected = True
        ElseIf Me.ManualUnProtected Then
            Me.ProtectBook(0)
        End If
        Dim sbookname As String = ""
        ' An empty name falls back to the book's current full path, so the rule copies below copy
        ' from the file just saved.
        If String.IsNullOrEmpty(sFileName) Then sFileName = m_sFullName
        Dim rslt As Boolean = m_oOperator.saveBook(DBHelper.GetKKWkDir(g_newConnState, m_sKk), _
            sFileName, sbookname, "", False, FileFormat)
        If rslt And sFileName <> "" And sFileName <> Me.m_sFullName Then
            cancel = True
            m_sFullName = sFileName
            m_sFileName = sbookname
        End If
        SaveRuleFileName = ""
        ' The extension is taken from the first dot, so "case.v1.xlsx" gives ".v1.xlsx" for every
        ' rule copy.
        dotPos = InStr(m_sFileName, ".")
        ext = Mid(m_sFileName, dotPos)

        ' Opening and closing rule copies changes the active workbook, so the current one is
        ' remembered for reactivation.
        currentFullName = g_oOperator.ActiveWorkbookFullName
        needActive = False

        ' Each mail rule gets its own copy named dir\RuleName plus ext, and any existing file of
        ' that name is replaced. Only rules with AttShowRtfIds have their copy opened, cleared of
        ' values not to be sent, saved and closed.
        For i = 0 To m_oRuleMail.Count - 1
            oRuleInsDT = m_oRuleMail.Item(i)
            SaveRuleFileName = dir & "\" & (oRuleInsDT.RuleName) & ext
            If (File.Exists(SaveRuleFileName)) Then
                File.Delete(SaveRuleFileName)
            End If
            File.Copy(sFileName, SaveRuleFileName)
            If (oRuleInsDT.AttShowRtfIds <> "") Then
                m_oOperator.openBook(dir, SaveRuleFileName, CESEnum_BookType.BkCase)
                ruleOpened = True
                ' 由于一些单元格可能发生了更新，所以要更新缓存
                ClearRngValNotSend(oRuleInsDT.AttShowRtfIds)
                ' 清除mark
                m_oOperator.saveBook(dir, SaveRuleFileName, sbookname, "", False, FileFormat)
                m_oOperator.CloseBook(True, False, "")
                ruleOpened = False
                needActive = True
            End If

        Next

        If (needActive) Then
            g_oXlMain.OnWorkbookActivate(currentFullName, "")
        End If

        If bUnProtected Then
            If Not ManualUnProtected Then
                ProtectBook(0)
            End If
        ElseIf Me.ManualUnProtected Then
            Me.UnProtectBook(True)
        End If
        ' Set once the restore is done, so the cleanup block does not repeat it.
        protRestored = True

        ' A failed book save skips the server save and returns False.
        If Not rslt Then Exit Function
        Dim wdFileNames As String = ""
        ' sXml stays empty unless CaseSave sets it, so the write-back after tagReturn can run only
        ' when this branch executes.
        If SimpleQry.UseNewVersionOfSaveForm(Me.RtId, Me.WftId) Then
            Dim re As Boolean = g_oEMnew.CaseSave(Me.KK, Me.RtId, Me.RcId, sXml, sPrompt, openIds, wiIds, wdFileNames, reSaveRcIds, _
                                          Me.IsNew, Me.WiId, Me.WftId, Me.WftName, temporary, 0, sNextWfts, _
                                          m_bWiIsReadOnly, IIf(m_oTmpProp.SaveFile, sFileName, ""), "", False, Nothing, updStack)
            ' A server failure is raised with the server's own number and text, so it reaches
            ' m_err through errH.
            If Not re Then
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
            End If
        End If
        ' 保存webContent时，要保存图片数据和保存附件
        If Not String.IsNullOrEmpty(m_sUpdStackPicNames) Then
            MakeUpdStackPicsForShareDoc(m_sUpdStackPicNames)
        End If
        If Not String.IsNullOrEmpty(m_sUpdStackLinkNames) Then
            MakeUpdStackLinksForShareDoc(m_sUpdStackLinkNames)
        End If
        DownWordFile(wdFileNames)
        Save = True

' Both the success path and the error path reach this point, and On Error Resume Next stops
' cleanup errors from re-entering errH.
tagReturn: On Error Resume Next
        ' After an error before the protection restore, an open rule copy is closed, the book is
        ' reactivated and its protection state is put back.
        If ruleOpened Then
            m_oOperator.CloseBook(True, False, "")
            needActive = True
        End If
        If Not protRestored Then
            If needActive Then g_oXlMain.OnWorkbookActivate(currentFullName, "")
            If bUnProtected Then
                If Not ManualUnProtected Then ProtectBook(0)
            ElseIf Me.ManualUnProtected Then
                Me.UnProtectBook(True)
            End If
        End If
        ' Data returned by a non-temporary server save is shown in the fields and the book is
        ' saved again, with protection lifted around that save as before. Any error already in
        ' m_err, including one from the main path, skips this second save.
        If Not temporary AndAlso Not Me.TmpProp.SaveFile AndAlso Len(sXml) > 0 Then
            ShowDataOnFlds(sXml, False, True, EnableShareDoc)
            If m_err.ErrNumber = 0 Then
                If bUnProtected Then
                    UnProtectBook(True)
                End If
                m_oOperator.saveBook(dir, sFileName, "", "", False, FileFormat)
                If bUnProtected Then
                    If Not ManualUnProtected Then ProtectBook(0)
                ElseIf ManualUnProtected Then
                    UnProtectBook(True)
                End If
            End If
        End If

        Exit Function
errH:
        ' The return value stays False, and the error is kept with a "SaveCase:" prefix for the
        ' caller.
        m_err.SetError(Err.Number, Err.Description, "SaveCase:")
        Resume tagReturn
    End Function



    ''' <summary>
    ''' Returns the first table in m_oXlTabs whose style and sheet match and whose span contains
    ''' base. Row-style tables are checked on r1..r2 and all other styles on c1..c2. For example, a
    ''' row table covering rows 5–9 matches base 7 but not base 10, and Nothing is returned when no
    ''' table matches.
    ''' </summary>
    Private Function GetTabForDelRow_(ByVal sheetId As Integer, ByVal rcFlag As CESEnum_TabStyle, ByVal [base] As Integer) As XlTable
        Dim oTab As XlTable = Nothing
        For Each oTab In m_oXlTabs
            If oTab.Style = rcFlag And oTab.SheetId = sheetId Then
                If rcFlag = CESEnum_TabStyle.r Then ' 要确定行号
                    If oTab.Rng.r1 <= [base] And [base] <= oTab.Rng.r2 Then
                        Return oTab
                    End If
                Else
                    If oTab.Rng.c1 <= [base] And [base] <= oTab.Rng.c2 Then
                        Return oTab
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Writes a copy of the active workbook as a_&lt;FileName&gt; in the work directory, replacing
    ''' any earlier copy, and returns its path. Protection is lifted for the copy and then set with
    ''' ProtectBook(0), whatever its state was before.
    ''' </summary>
    Private Function SaveCaseLocal() As String


        ' 去除原来的a文件
        Dim File As String
        File = DBHelper.GetKKWkDir(g_newConnState, KK) & "\a_" & FileName
        If System.IO.File.Exists(File) Then
            System.IO.File.Delete(File)
        End If
        UnProtectBook(False)
        ' SaveCopyAs leaves the open workbook bound to its own path.
        Me.m_oOperator.ActiveWorkbook.SaveCopyAs(File)
        ProtectBook(0)
        SaveCaseLocal = File
    End Function


    ''' <summary>
    ''' Loads the user's rights on template m_sRtId into the book's flags. If the lookup fails, the
    ''' manager's error is raised and the flags are left unchanged.
    ''' </summary>
    Friend Sub GetAcl()
        Dim oACMgr As cACMgr
        oACMgr = New cACMgr
        oACMgr.Connect(g_newConnState, "", "", "")
        Dim oTmpAcl As cUserTmpAcl  ' 对卷宗的权限
        If Not oACMgr.UserTmpAcl(g_newConnState.loginInfo.userId, m_sRtId, oTmpAcl) Then
            Err.Raise(oACMgr.ErrNumber, , oACMgr.ErrDescription)
        End If
        m_bCanExport = oTmpAcl.Export
        m_bCanPrint = oTmpAcl.Print
        m_bSaveLocal = oTmpAcl.saveLocal
        m_bCanDeleteDetails = oTmpAcl.deleteDetail
        m_bCreate = oTmpAcl.Create
    End Sub

    ''' <summary>
    ''' Fills tpXml, rcXml, propXml and shapeXml for printing and returns True only when all four
    ''' are built. It refuses books where m_bMakeweb is False or no valid printer exists, and errors
    ''' are shown to the user through EchoError.
    ''' </summary>
    Friend Function CasePrint(ByVal options As String, ByRef tpXml As String, ByRef rcXml As String, _
                ByRef propXml As String, ByRef shapeXml As String) As Boolean
        On Error GoTo errH
        Dim root As XmlElement
        If Not m_bMakeweb Then
            EchoMsgInExcel(ResourceControl.LoadResString(R.R24615), MessageBoxIcon.Exclamation) '打印选择对象必须是禁止修改模板'"打印选择对象必须是禁止修改模板！"
            Exit Function
        Else
            ' 1. 获取打印属性
            Dim oprinterset As New PrinterSettings

            If Not oprinterset.IsValid Then
                EchoMsgInExcel(ResourceControl.LoadResString(R.R28616), MessageBoxIcon.Exclamation) 'No default printer selected. Exiting Print method, no pages printed.
                Exit Function
            End If
            root = Me.Tmp_refreshPrintProp
            If Not Me.Print_verifyPaperName(root) Then Exit Function

        End If
        Dim tpx As XmlElement
        tpx = Me.GetTpRoot_
        If tpx Is Nothing Then
            EchoMsgInExcel(ResourceControl.LoadResString(R.R28617), MessageBoxIcon.Exclamation) 'tp 节点不存在。"
            Exit Function
        End If

        Dim xmlDoc As XmlDocument = tpx.OwnerDocument
        ' tpx is the cached m_oTpRoot itself, so whatever Print_cutTp_ and Print_expandTp change
        ' on it stays there for later calls.
        Me.Print_cutTp_(tpx)
        Dim oNodeList As XmlNodeList

        Dim printSheetId As Integer = -1
        ' The third comma field of options selects the active sheet only, and -1 means all sheets.
        ' An options string with fewer than three fields raises an error and goes to errH.
        If Split(options, ",")(2) = CStr(CESEnum_valState.True) Then
            printSheetId = m_oOperator.activeSheetId
        End If
        ' 调整功能
        If Me.m_bExpended Then
            If Not Me.Print_expandTp(tpx, root) Then
                Exit Function
            End If
        End If
        Dim tpClone As XmlElement
        ' The later sheet cuts and cell values go into this deep clone, not into the cached root.
        tpClone = tpx.CloneNode(True)
        Me.Print_getCasePrintProp(root, printSheetId)
        Dim sheetId As Integer
        Dim xmlDoc2 As XmlDocument
        xmlDoc2 = New XmlDocument
        Dim xmlVal As String
        Dim oXlTab As XlTable
        Dim i As Integer
        ' With printSheetId -1 the term "-1=-1" is true, so every Sheet matches; with 3 the filter
        ' becomes "3=-1 or @sh='3'".
        oNodeList = root.SelectNodes("RT/Sheet[(" & printSheetId & "=-1 or @sh='" & printSheetId & "')]")
        For Each r As XmlElement In oNodeList
            ' For force-hidden sheets the clone is serialized, handed to GetRowColSize with the
            ' sheet id, and reloaded from xmlVal, so tpClone then belongs to xmlDoc2.
            If Print_getPropVal(r, ModPrint.esPropName.esPNForceHide, "", "", "0") = CESEnumAnyInt.af_True Then
                xmlVal = tpClone.OuterXml
                m_oOperator.GetRowColSize(xmlVal, r.GetAttribute("sh"))
                xmlDoc2.LoadXml(xmlVal)
                tpClone = xmlDoc2.DocumentElement
            End If
        Next
        oNodeList = root.SelectNodes("RT/Sheet[(" & printSheetId & "=-1 or @sh='" & printSheetId & "')]")
        For Each r As XmlElement In oNodeList
            ' The sheet's horizontal page breaks are stored on a PageBreaks child, which is
            ' created if it is missing.
            Dim pageBreaks As String = m_oOperator.GetPageBreaks(CInt(r.GetAttribute("sh")))
            Dim pageBreaksNode As XmlNode = r.SelectSingleNode("./PageBreaks")
            If pageBreaksNode Is Nothing Then
                pageBreaksNode = r.OwnerDocument.CreateElement("PageBreaks")
                r.AppendChild(pageBreaksNode)
            End If
            CType(pageBreaksNode, XmlElement).SetAttribute("HPageBreaks", pageBreaks)
        Next

        Me.Print_cutSheet(tpClone, printSheetId)

        Dim isFullSheet As Boolean = False '整个sheet从tp中取
        ' isFullSheet becomes True only if at least one matching property exists and none of them
        ' has PropValue1 "0".
        oNodeList = root.SelectNodes("RT/Sheet/Prop[(" & printSheetId & "=-1 or ../@sh='" & printSheetId & "') and @PropName='" & gaPrintPropName(18) & "']")
        If oNodeList.Count > 0 Then
            isFullSheet = True
            For Each p As XmlElement In oNodeList
                If p.GetAttribute("PropValue1") = "0" Then
                    isFullSheet = False
                    Exit For
                End If
            Next
        End If

        Dim iRow As Integer
        Dim iCol As Integer
        Dim xmlDoc1 As XmlDocument = New XmlDocument

        Dim indicator As String = ""
        Dim WaterMarkingInfo As ESWaterMarking = SimpleQry.GetWaterMarking("", 0)
        oNodeList = root.SelectNodes("RT/Sheet")
        For i = 0 To oNodeList.Count - 1
            Dim roots As XmlElement = CType(oNodeList.Item(i), XmlElement)
            ' 水印设置,与普通打印不一样，普通打印的话是指定打印范围下的水印
            ' 此处关系到水印模板在打印预览时是否在客户端存在，因此从表中读取水印内容一起传递到客户端
            ' GetWaterMarking返回示例：<w bt = ""4"" mr=""0"" mb=""0"" word=""某工程&lt;Now:yyyy年m月dd日&gt;&lt;TabField1&gt;队"" color=""0"" fontsize=""48"" fonttype=""宋体"" weight=""100"" disp=""0""></w>
            ' watermarkingenabled=  与事务代码表保持一致,0--不启用水印、1--启用水印，采用客户端缓存值、2--破坏缓存，从最新值中读取
            Dim nodeWM As XmlNode = roots.SelectSingleNode("Prop[@PropName='watermarkingenabled']")
            ' Without the watermark property, or with "0", any WaterMarking node is removed. With
            ' "2", the table's watermark is added if the sheet has none. Other values leave the
            ' sheet unchanged.
            If nodeWM IsNot Nothing Then
                Select Case nodeWM.Attributes.GetNamedItem("PropValue1").InnerText
                    Case "0"
                        Dim wmn As XmlNode = roots.SelectSingleNode("WaterMarking")
                        If wmn IsNot Nothing Then roots.RemoveChild(wmn)
                    Case "2"
                        Dim wmn As XmlNode = roots.SelectSingleNode("WaterMarking")
                        If wmn Is Nothing AndAlso WaterMarkingInfo IsNot Nothing Then
                            xmlDoc1.LoadXml(WaterMarkingInfo.ToXml(False))
                            roots.AppendChild(roots.OwnerDocument.ImportNode(xmlDoc1.DocumentElement, True))
                        End If
                End Select
            Else
                Dim wmn As XmlNode = roots.SelectSingleNode("WaterMarking")
                If wmn IsNot Nothing Then roots.RemoveChild(wmn)
            End If

        Next

        Dim value As Object
        ' 处理外框值
        If Not isFullSheet Then
            ' Each flagged cell gets its live value and display text, and error values become
            ' empty strings.
            oNodeList = tpClone.SelectNodes("WebContent/cs/cssh/c[(not(@inf) or @inf=0) and @fs=1 ]")
            For Each r As XmlElement In oNodeList
                sheetId = CInt(r.ParentNode.Attributes.GetNamedItem("i").Value)
                iRow = r.GetAttribute("r1")
                iCol = r.GetAttribute("c1")
                value = m_oOperator.GetCellVal(sheetId, iRow, iCol, indicator)

                If Not IsError(value) Then
                    r.SetAttribute("v", CStr(value))
                    r.SetAttribute("txt", indicator)
                Else
                    r.SetAttribute("v", "")
                    r.SetAttribute("txt", "")
                End If
            Next
        End If

        oNodeList = tpClone.SelectNodes("WebContent/cs/cssh/c[(not(@inf) or @inf=0) and @fs=1 ]")

        ' Only tables on the printed sheet, or all tables, are passed to GetData.
        If printSheetId > -1 Then
            oNodeList = tpClone.SelectNodes("ts/t[@sh=" & printSheetId & "]")
        Else
            oNodeList = tpClone.SelectNodes("ts/t")
        End If

        Dim sXml As String = String.Empty
        If Me.GetData(sXml, oNodeList) Then ' 这个获得整个tp的数据
        End If

        ' The "<d/>" fallback gives the LoadXml below a root element.
        If String.IsNullOrEmpty(sXml) Then
            sXml = "<d/>"
        End If

        tpXml = tpClone.OuterXml
        rcXml = sXml

        ' 处理水印，此处的水印是因为属性值引起水印的变化，除了计算字段的水印在这里（Web端）处理
        Dim evt As New Dictionary(Of String, Object)
        g_oEMnew.getUserInfo(evt, g_newConnState.loginInfo.userId, True)
        Dim xmlData As XmlDocument = New XmlDocument
        xmlData.LoadXml(sXml)
        oNodeList = root.SelectNodes("RT/Sheet")
        Dim key As String
        For i = 0 To oNodeList.Count - 1
            Dim s As XmlElement = CType(oNodeList.Item(i), XmlElement)
            Dim wmn As XmlNode = s.SelectSingleNode("WaterMarking")
            If wmn Is Nothing Then Continue For

            Dim word As String = PubFunc.getNodeAttr(CType(wmn, XmlElement), "word", "")
            If String.IsNullOrEmpty(word) Then
                Continue For
            End If
            ' Placeholders "<key>" in the watermark text are replaced with user info values, then
            ' "<T5.F2>" is replaced with the txt of the first f[@i='2'] under t[@i='5'], for
            ' F-style tables only.
            For Each key In evt.Keys
                word = word.Replace("<" & key & ">", evt(key).ToString)
            Next

            Dim sName As String
            For Each oXlTab In m_oXlTabs
                If oXlTab.Style = CESEnum_TabStyle.F Then
                    For fi As Integer = 1 To oXlTab.FieldCount
                        Dim f As XlField = oXlTab(fi)
                        sName = "T" & oXlTab.TabId & ".F" & (f.fldId)
                        sName = "<" & (sName) & ">"
                        Dim xmlFld As XmlElement
                        xmlFld = xmlData.DocumentElement.SelectSingleNode("t[@i='" & oXlTab.TabId & "']/r/f[@i='" & f.fldId & "']")
                        If xmlFld Is Nothing Then Continue For
                        word = word.Replace(sName, PubFunc.getNodeAttr(xmlFld, "txt", ""))
                    Next fi
                End If
            Next
            CType(wmn, XmlElement).SetAttribute("word", word)
        Next
        propXml = root.OuterXml
        ' The shape request uses its own rule, True only when all sheets print, not the value set
        ' from the properties.
        If printSheetId = -1 Then
            isFullSheet = True
        Else
            isFullSheet = False
        End If
        shapeXml = m_oOperator.GetShapeXml(isFullSheet)
        AdjustShapeXml(shapeXml)

        CasePrint = True
tagReturn:
        On Error Resume Next
        xmlDoc = Nothing
        xmlDoc2 = Nothing

        Exit Function
errH:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "CasePrint", True, False)
        Resume tagReturn
    End Function

    ''' <summary>
    ''' Builds the template root once and caches it in m_oTpRoot: a tp element holding the style XML
    ''' for m_sRtId, then the table XML from m_oTabs. Later calls return the same element unchanged.
    ''' An empty style string, the value "a", or unparsable XML each raise an error.
    ''' </summary>
    Private Function GetTpRoot_() As XmlElement
        If m_oTpRoot IsNot Nothing Then
            Return m_oTpRoot
        End If

        Dim oTmpRepo As cTmpRepo
        oTmpRepo = New cTmpRepo
        oTmpRepo.Connect(g_newConnState, "", "")
        Dim cssXml As String
        cssXml = oTmpRepo.GetCss(m_sRtId, False)
        If Len(cssXml) = 0 Then
            ErrorControl.RaiseError(R.R28618, "")
        End If

        If cssXml = "a" Then
            Err.Raise(-1, , "web 格式有误 (-2)。")
        Else
            Try
                m_oXml.LoadXml(cssXml)
            Catch ex As Exception
                Err.Raise(-1, , "web 格式有误 (-3), " & ex.Message)
            End Try
        End If
        ' 获得样式数据
        Dim xmlStylles As XmlElement
        Dim xmlApp As XmlElement
        xmlStylles = m_oXml.DocumentElement
        ' The tp element is created by m_oXml but not attached, so appending a document element
        ' moves it under tp before m_oXml is reloaded with the table XML.
        m_oTpRoot = m_oXml.CreateElement("tp")
        m_oTpRoot.AppendChild(xmlStylles)

        ' 获得表体。
        m_oXml.LoadXml(m_oTabs.GenerateXML(False, "", "", Nothing))
        xmlApp = m_oXml.DocumentElement
        m_oTpRoot.AppendChild(xmlApp)

        Return m_oTpRoot

    End Function

End Class
