' Builds print and data XML for a case workbook and handles several actions on the active cell.
' Print_getCasePrintProp copies each page-setup entry's range address into a GROUP node of the
' report XML, along with parsed bounds. Print_cutSheet prunes template SHEET nodes down to those
' for one sheet plus the shared ones, and GetData merges the data specs of several tables into one
' ref element; Print_getCasePrintProp and GetData both create or load nodes through the shared
' m_oXml document. The remaining methods record the print time, resolve a cell's picture path,
' fill a cell from a fingerprint reader and replace shape ids with image handles. Option Compare
' Text makes the string comparisons here case-insensitive.
Option Compare Text

Imports CLDBCommon

Partial Class XlCaseBook
    Inherits XlBook


    ''' <summary>
    ''' Walks the page-setup entries and mirrors each entry's address into propRoot. With iSh = -1
    ''' every entry is handled; otherwise only entries whose tpshidx equals iSh are handled. Invalid
    ''' addresses raise an error after the partly written GROUP node has been removed.
    ''' </summary>
    Private Sub Print_getCasePrintProp(ByRef propRoot As Xml.XmlElement, Optional ByVal iSh As Int32 = -1)
        If m_oSheetsPageSetup Is Nothing Then Exit Sub
        Dim sName As String
        Dim oAGV As Xml.XmlElement
        Dim oProp As Xml.XmlElement
        Dim sArr() As String
        Dim sAdd As String

        Dim r1 As Int32
        Dim c1 As Int32
        Dim r2 As Int32
        Dim c2 As Int32

        Dim iTpShIdx As Int32
        Dim oRepInfo As Xml.XmlElement
        For Each oProp In m_oSheetsPageSetup.ChildNodes
            iTpShIdx = oProp.GetAttribute("tpshidx")
            If iSh = -1 OrElse iSh = iTpShIdx Then
                ' Each entry is assumed to contain at least one element with this tag, since
                ' Item(0) is dereferenced directly.
                sName = oProp.GetElementsByTagName(ModPrint.gaPrintPropName(9)).Item(0).Attributes.GetNamedItem("name").Value
                ' oRepInfo must exist in propRoot, because the following line uses it without a
                ' null check.
                oRepInfo = propRoot.SelectSingleNode("SHEET" & oProp.GetAttribute("name") & "")
                oAGV = oRepInfo.SelectSingleNode("GROUP" & ModPrint.gaPrintPropName(9) & "")
                ' A non-empty address creates or updates the GROUP node. An empty address removes
                ' any existing node, so a cleared setting leaves no stale bounds behind.
                If sName <> "" Then
                    If oAGV Is Nothing Then
                        oAGV = m_oXml.CreateElement("GROUP")
                        oRepInfo.AppendChild(oAGV)
                        oAGV.SetAttribute("name", ModPrint.gaPrintPropName(9))
                    End If
                    With oAGV
                        .SetAttribute("sp", sName)
                        ' A comma-separated address holds several areas. For "A1:B2,D4", sArr has
                        ' length 2, so the multi-area branch runs.
                        sArr = sName.Split(","c)
                        If sArr.Length = 1 Then
                            If XlFunc.RngBound(sName, r1, c1, r2, c2) Then
                                .SetAttribute("r1", r1)
                                .SetAttribute("c1", c1)
                                .SetAttribute("r2", r2)
                                .SetAttribute("c2", c2)
                            Else
                                ' The node is detached before raising, so propRoot never keeps a
                                ' group whose address failed to parse. Err.Raise then leaves the
                                ' method.
                                oRepInfo.RemoveChild(oAGV)
                                Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString("18203", ""), sName))
                            End If
                        Else
                            sAdd = ""
                            For i As Int32 = 0 To sArr.Length - 1
                                If Not XlFunc.RngBound(sArr(i), r1, c1, r2, c2) Then
                                    oRepInfo.RemoveChild(oAGV)
                                    Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString("18203", ""), sArr(i)))
                                End If
                                ' r1..c2 on the node always describe the first area only. Every
                                ' area, the first included, also goes into agadd.
                                If i = 0 Then
                                    .SetAttribute("r1", r1)
                                    .SetAttribute("c1", c1)
                                    .SetAttribute("r2", r2)
                                    .SetAttribute("c2", c2)
                                End If
                                ' Each area is formatted as "r1,c1;r2,c2" and appended to sAdd
                                ' with "|" as the separator.
                                PubFunc.AppItemToList(r1 & "," & c1 & ";" & r2 & "," & c2, sAdd, "|", False)
                            Next
                            .SetAttribute("agadd", sAdd)
                        End If
                    End With
                ElseIf Not oAGV Is Nothing Then
                    oRepInfo.RemoveChild(oAGV)
                End If

                ' The loop ends at the first handled entry whose sh attribute equals iSh. With iSh
                ' = -1, this is any entry whose sh is -1.
                If iSh = oProp.GetAttribute("sh") Then Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps only the template SHEET nodes whose tpshidx matches the ones collected from sheet sh
    ''' and from the shared sheets (sh = -1). If neither kind of node exists, tpRoot is left
    ''' untouched.
    ''' </summary>
    Private Sub Print_cutSheet(ByRef tpRoot As Xml.XmlElement, ByVal sh As Int32)
        Dim oNodeList As Xml.XmlNodeList
        Dim oNode As Xml.XmlElement
        Dim sStartCellAdd As String = ""
        Dim tpShIdxs As String
        ' A negative sh skips the per-sheet lookup, so only the shared sheets' indexes are
        ' collected.
        If sh > -1 Then
            oNodeList = tpRoot.SelectNodes("SHEET[@sh=""" & sh & """]")
            If oNodeList.Count > 0 Then
                For Each oNode In oNodeList
                    PubFunc.AppItemToList(oNode.GetAttribute("tpshidx"), sStartCellAdd, "", False)
                Next
            End If
        End If
        oNodeList = tpRoot.SelectNodes("SHEET[@sh=""" & "-1" & """]")
        If oNodeList.Count > 0 Then
            For Each oNode In oNodeList
                PubFunc.AppItemToList(oNode.GetAttribute("tpshidx"), sStartCellAdd, "", False)
            Next
        End If
        ' Removal runs only when at least one index was collected; otherwise every SHEET node
        ' would match the not() filter.
        If sStartCellAdd <> "" Then
            tpShIdxs = "SHEET[@tpshidx=""" & sStartCellAdd & """]"
            oNodeList = tpRoot.SelectNodes("SHEET[not(@tpshidx=""" & sStartCellAdd & """)]")
            For Each oNode In oNodeList
                oNode.ParentNode.RemoveChild(oNode)
            Next
            tpShIdxs = "SHEET[not(@tpshidx=""" & sStartCellAdd & """)]"
            oNodeList = tpRoot.SelectNodes(tpShIdxs)
            For Each oNode In oNodeList
                oNode.ParentNode.RemoveChild(oNode)
            Next
            oNodeList = tpRoot.SelectNodes(tpShIdxs)
            For Each oNode In oNodeList
                oNode.ParentNode.RemoveChild(oNode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Asks m_oOperator for a data-spec XML string per table node and gathers the parsed results
    ''' under one ref element in dataSpec. It returns True only if every node succeeded. On an empty
    ''' list, a failure or an error, it returns False and dataSpec keeps its old value.
    ''' </summary>
    Private Function GetData(ByRef dataSpec As String, ByRef tsNl As Xml.XmlNodeList) As Boolean
        GetData = False
        Dim tbIdx As Int32
        Dim ts As CESEnum_TabStyle
        Dim oRfXml As Xml.XmlElement = Nothing
        Dim oRoot As Xml.XmlElement
        Dim sRfs As String = String.Empty
        Dim bSucc As Boolean
        On Error GoTo L2
        If tsNl.Count <> 0 Then
            oRoot = m_oXml.CreateElement("ref")
            For Each oNd As Xml.XmlElement In tsNl
                tbIdx = oNd.GetAttribute("tb")
                ts = oNd.GetAttribute("ts")
                sRfs = String.Empty
                oRfXml = Nothing
                ' For a ts value outside these cases, bSucc keeps its previous value. On the first
                ' node that value is False, which ends the method through L1.
                Select Case ts
                    Case CESEnum_TabStyle.simple
                        bSucc = m_oOperator.getDataSpec_Simple(oNd.OuterXml, sRfs)
                    Case CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol
                        bSucc = m_oOperator.getDataSpec_RowOrCol(oNd.OuterXml, sRfs)
                    Case CESEnum_TabStyle.cross
                        bSucc = m_oOperator.getDataSpec_Cross(oNd.OuterXml, sRfs)
                End Select
                If Not bSucc Then GoTo L1
                If Not String.IsNullOrEmpty(sRfs) Then
                    ' LoadXml replaces the whole content of the shared m_oXml. The new root
                    ' belongs to the same document as oRoot, so it can be moved under oRoot.
                    m_oXml.LoadXml(sRfs)
                    oRfXml = m_oXml.DocumentElement
                End If
                If Not oRfXml Is Nothing Then oRoot.AppendChild(oRfXml)
            Next
            dataSpec = oRoot.OuterXml
            GetData = True
        End If
L1:
        oRfXml = Nothing
        oRoot = Nothing
        Exit Function
L2:
        ' The error is reported, then Resume L1 returns False.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "", True)
        Resume L1
    End Function

    ''' <summary>
    ''' Stores the print time for m_sRcId through the repository. A failure is raised into the Catch
    ''' block and reported there, not passed on to the caller.
    ''' </summary>
    Friend Sub SetPrintTime()
        Try
            Dim oCaseRepos As New cRepCaseRepo
            oCaseRepos.Connect(g_newConnState, "", "")
            If Not oCaseRepos.setPrintTime(Me.m_sRcId) Then
                Err.Raise(oCaseRepos.ErrNumber, , oCaseRepos.ErrDescription)
            End If
            oCaseRepos = Nothing
        Catch ex As Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, Err.Description, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the local picture path for the active cell's stored value. It returns "" when there
    ''' is no active field or no matching row. On an error it reports the failure and returns
    ''' without assigning a result.
    ''' </summary>
    Friend Function GetPicPath(ByVal oEm As cESM) As String
        If m_oActF Is Nothing Then
            GetPicPath = ""
            Exit Function
        End If
        Dim oParams As New cESParams
        On Error GoTo ErrHand
        Dim fldId As Int32 = m_oOperator.ActCellFldId
        Dim rowIdx As Int32 = m_oOperator.ActCellRowIdx
        Dim colIdx As Int32 = m_oOperator.ActCellColIdx
        Dim oRs As IESRecordset
        Dim sExt As String
        Dim sSplitPath As String
        Dim SQL As String
        SQL = "select picobjectpath,picext from repcaseValue where rcid=@rcId and fldid=@fldId and tabrowid=@rowIdx and tabcolid=@colIdx"
        oParams.SetText(0, "@rcId", m_sKk, False, False, Nothing)
        ' The field id comes from m_oActF; the row and column come from the operator's active
        ' cell.
        oParams.SetInt(1, "@fldId", m_oActF.fldId, False, Nothing)
        oParams.SetInt(2, "@rowIdx", rowIdx, False, Nothing)
        oParams.SetInt(3, "@colIdx", colIdx, False, Nothing)
        oRs = m_oDbaLocal.ExecQuery(SQL, oParams, Nothing)
        ' Using disposes the recordset even when an error raised inside it jumps to ErrHand.
        Using oRs
            If Not oRs.eof Then
                sSplitPath = oRs.fields(1)
                ' When no path is stored, oEm.SrcPicToLocal produces one. A nonzero oEm.ErrNumber
                ' is turned into a raised error so that ErrHand reports it.
                If sSplitPath = "" Then
                    If oRs.fields("picext", "") <> "" Then
                        sSplitPath = oEm.SrcPicToLocal(m_sKk, oRs.fields("picext", ""), 1)
                        If oEm.ErrNumber <> 0 Then
                            Err.Raise(oEm.ErrNumber, , oEm.ErrDescription)
                        End If
                    Else
                        sExt = oRs.fields(0)
                        sSplitPath = oEm.SrcPicToLocal(m_sKk, sExt, 0)
                        If oEm.ErrNumber <> 0 Then
                            Err.Raise(oEm.ErrNumber, , oEm.ErrDescription)
                        End If
                    End If
                End If
            Else
                sSplitPath = ""
            End If
        End Using
        GetPicPath = sSplitPath
L2:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, "获取管理库错误", True, 0)
        Resume L2
    End Function

    ''' <summary>
    ''' Reads a fingerprint template from the reader and writes it into the active cell. When
    ''' nothing is captured, the cell is left unchanged.
    ''' </summary>
    Friend Sub GetFingerTemplate()
        Dim bEnabledEvents As Boolean
        On Error GoTo ErrHand
        With Me.m_oActF
            Dim sVal As String = ""
            Dim oTp As ESRtField = Me.m_oTabs.ItemById(m_oActT.TabId).Fields.ItemById(.fldId)
            Dim oFP As New ESFpCore.EsFpCore
            Dim sTemp As String = ""
            Dim sBase64 As String = ""
            Dim sheetIdx As Integer = ActiveRng.sheetIdx
            Dim rowIdx As Integer = ActiveRng.r1
            Dim colIdx As Integer = ActiveRng.c1
            ' The cell value is sTemp, followed directly by sBase64 when the reader returned one.
            If oFP.GatherFpTemplate("", "", sTemp, sBase64) Then
                If sBase64 = "" Then
                    sVal = sTemp
                Else
                    sVal = sTemp & "" & sBase64
                End If
            End If
            oFP = Nothing
            If sVal = "" Then Exit Sub
            ' DisableEvent's result records whether events were on. That lets both the normal path
            ' and ErrHand switch them back on only when this method turned them off.
            If m_oTmpProp.DisableExlEventWhenGetFinger Then bEnabledEvents = DisableEvent()
            Dim sOldVal As String = m_oOperator.ActCellStrVal
            ' The flag is raised only for the duration of the assignment to the active cell.
            m_bOnGetFingerPrintValue = True
            m_oOperator.ActCellStrVal = sVal
            m_bOnGetFingerPrintValue = False
            ' With events disabled, no change handling ran for the write, so the dependent trigger
            ' objects are collected and created here. This is skipped when the value did not
            ' actually change.
            If m_oTmpProp.DisableExlEventWhenGetFinger Then
                If bEnabledEvents Then EnableEvent()
                If sOldVal = sVal Then Exit Sub
                Dim oTriggers As New Dictionary(Of String, String)
                Dim sTriggerCellAdd As String = ""
                Dim oTriggerObjAdds As New Dictionary(Of String, String)
                Dim sTriggerObjAddAdd As String = ""
                GetTriggerObjs(Me.m_oActT.LocalName, Me.m_oActF, oTriggers, sTriggerCellAdd, oTriggerObjAdds, sTriggerObjAddAdd, "")
                CreTriggerObjs(oTriggers, sTriggerCellAdd, oTriggerObjAdds, sTriggerObjAddAdd, True, Me.ActiveRng)
                Me.m_oActV = sVal
                m_bOnGetFingerPrintValue = False
            End If
        End With
        Exit Sub
ErrHand:
        ' Clears the flag and restores events before reporting, so a failure does not leave the
        ' workbook in capture mode.
        m_bOnGetFingerPrintValue = False
        If bEnabledEvents Then EnableEvent()
        ErrorControl.EchoError(Err.Number, Err.Description, "获取指纹模板错误", True, 0)
    End Sub


    ''' <summary>
    ''' Replaces each shape's atobjid in shapeXml with an image handle taken through the clipboard.
    ''' OLE controls give an enhanced metafile, pictures give an image copied in the format passed
    ''' to Copy, and other shapes get 0. Empty input is returned unchanged.
    ''' </summary>
    Private Sub AdjustShapeXml(ByRef shapeXml As String)
        If Len(shapeXml) = 0 Then Exit Sub
        Dim oXml As New Xml.XmlDocument
        Dim oShp As Xml.XmlElement
        Dim shpId As Int32
        Dim atObj As Object = Nothing
        Dim hMeta As Int32

        oXml.LoadXml(shapeXml)
        For Each oShp In oXml.DocumentElement.ChildNodes
            shpId = oShp.GetAttribute("atobjid")
            atObj = m_oOperator.AtObject(shpId)
            ' If any id cannot be resolved, the method exits before writing back, so shapeXml
            ' keeps all of its original ids.
            If atObj Is Nothing Then
                Exit Sub
            End If
            If atObj.ShapeType = CESShapeType.CESOLEControlObject Then
                atObj.Copy(2, cstXLPICTURE)
                If IsClipboardFormatAvailable(cstCFENHMETAFILE) Then
                    OpenClipboard(0)
                    hMeta = GetClipboardData(cstCFENHMETAFILE)
                    CloseClipboard()
                    ' A handle returned by GetClipboardData stays owned by the clipboard. It is
                    ' duplicated so that the stored handle stays valid after the clipboard
                    ' changes.
                    hMeta = CopyEnhMetaFile(hMeta, Nothing)
                Else
                    hMeta = 0
                End If
            ElseIf atObj.ShapeType = CESShapeType.CESPicture Then
                atObj.Copy(1, 2)
                If IsClipboardFormatAvailable(2) Then
                    OpenClipboard(0)
                    hMeta = GetClipboardData(2)
                    CloseClipboard()
                    ' The bitmap is copied for the same reason: the clipboard keeps ownership of
                    ' the handle it returned.
                    hMeta = CopyImage(hMeta, 0, 0, 0, &H4)
                Else
                    hMeta = 0
                End If
            Else
                hMeta = 0
            End If
            oShp.SetAttribute("atobjid", hMeta)
        Next
        shapeXml = oXml.OuterXml
    End Sub

End Class
