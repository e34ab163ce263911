' Recalculates a book after a cell edit and returns what changed as JSON. The book named by query
' key "k" is rebuilt from the session, and the posted cell data is merged into it. The "auto" bit
' mask then chooses which steps run: formulas, rules, charts, conditional formats, data validation
' and numbering. The cell position from the form drives every step. The book is always saved back
' to the session before the reply, even after an error. A "second" call (useBy) applies the cell's
' rules only, and may answer with an expand flag in place of results.
Imports System
Imports System.Data
Imports System.Text
Imports System.Xml
Imports ESCore3
Imports CLDBCommon
Imports ESCal3


Imports ESWeb10.ESWeb10.inc
Namespace ESWeb10.ESWeb10
Public Partial Class RequestUrl_requestCal
    Inherits ESBasePage

    Private msT As String
    ''' <summary>
    ''' Error state filled inside Page_Load and read once when the JSON reply is built.
    ''' </summary>
    Private mbHasError As Boolean = False
    Private miErrNum As Integer = -1
    Private msErrMsg As String = "error"
    ''' <summary>
    ''' Passed to Rule_Apply; it becomes False for "second" calls.
    ''' </summary>
    Private mbFirst As Boolean = True
    Private thisBookKey As String

    Private mhBookDatas As Hashtable
    Private moBaseBook As BaseBook

    ''' <summary>
    ''' Takes the session's book table, or an empty one, so the key lookup in Page_Load never works
    ''' on Nothing.
    ''' </summary>
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        If Session("bookDatas") IsNot Nothing Then
            mhBookDatas = CType(Session("bookDatas"), Hashtable)
        Else
            mhBookDatas = New Hashtable
        End If
    End Sub


    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim varRes_Rows As ArrayList
        Dim bPostBack As Boolean
        Dim bRtnExpand As Boolean
        Dim hOps As Hashtable
        Dim useBy As String
        If Session("conn") Is Nothing Then
            mbHasError = True : miErrNum = 64 : msErrMsg = mRm.GetString("S00272")
        Else

            Dim iR As Integer = -1
            Dim iC As Integer = -1
            bPostBack = False
            bRtnExpand = False
            varRes_Rows = New ArrayList
            useBy = ""
            Try
                thisBookKey = Request.QueryString("k")
                ' An unknown book key gives the same error 64 as a missing session.
                If Not mhBookDatas.ContainsKey(thisBookKey) Then
                    mbHasError = True : miErrNum = 64 : msErrMsg = mRm.GetString("S00272")
                    Exit Try
                Else
                    moBaseBook = New BaseBook(thisConn, mhBookDatas(thisBookKey), True, Nothing, False)
                End If

                useBy = Request.Form("useBy")

                Dim iT As Integer
                Dim bcalNeed As Boolean = False
                Dim bApplyRule As Boolean = False
                Dim bChartNeed As Boolean = False
                Dim bLinkDroplist As Boolean = False
                Dim bCalDataValidation As Boolean = False
                Dim bNeedCalCellsByPosition As Boolean = False
                Dim bMakeAutoNo As Boolean = False
                Dim sXmlData As String = Request.Form("data")

                ' Merges the posted cell data into the session copy of the book and uses the
                ' result as the book's value array.
                moBaseBook.moArrV = inc.mainfunc.joinClnArrvToSession(sXmlData, Page, thisBookKey, False)
                If useBy = "second" Then
                    mbFirst = False
                    bcalNeed = False
                    bApplyRule = True
                Else
                    ' Each bit turns on one step; for example auto = 5 (1 + 4) runs formulas and
                    ' charts only.
                    Dim auto As Integer = CInt(Request.Form("auto"))
                    bcalNeed = ((auto And 1) = 1)
                    bApplyRule = ((auto And 2) = 2)
                    bChartNeed = ((auto And 4) = 4)
                    bLinkDroplist = ((auto And 8) = 8)
                    bCalDataValidation = ((auto And 16) = 16)
                    bNeedCalCellsByPosition = ((auto And 32&) = 32&)
                    bMakeAutoNo = ((auto And 64&) = 64&)
                End If
                ' The client sends a zero-based sheet index, and the XPath below uses one-based
                ' sheets; for example t = "0" gives iT = 1.
                iT = CInt(Request.Form("t") + 1)
                iR = CInt(Request.Form("r"))
                iC = CInt(Request.Form("c"))

                If bcalNeed = True Then
                    ' Marks the formula cells that depend on this cell; CalFormulas runs only if
                    ' any were marked.
                    moBaseBook.moCalculator.getNeedCalCellsByParam(iT, iR, iC, moBaseBook.mhFormulaCells)

                    If moBaseBook.NeedCalFormulas Then
                        moBaseBook.CalFormulas()

                    End If
                End If

                If bNeedCalCellsByPosition Then
                    moBaseBook.MakeAutoIdByPosition(iT, iR, iC)
                End If
                If bMakeAutoNo Then
                    moBaseBook.EncodeByPosition(iT, iR, iC)
                End If

                If bApplyRule = True Then
                    Dim sRuleId As String = ""
                    ' Finds the sheet field whose row and column range covers the edited cell; its
                    ' "rules" attribute lists the rule ids. When no field covers the cell, the
                    ' rest of the steps are skipped.
                    Dim oNode As XmlElement = moBaseBook.moTsNode.SelectSingleNode("t/f[@sh='" & iT & "' and @r1<=" & iR & " and @r2>=" & iR & " and @c1<=" & iC & " and @c2>=" & iC & "]")
                    If oNode Is Nothing Then Exit Try
                    If oNode.Attributes.GetNamedItem("rules") IsNot Nothing Then sRuleId = oNode.GetAttribute("rules")

                    If sRuleId <> "" Then
                        Dim iR2 As Integer = -1
                        Dim iC2 As Integer = -1
                        If useBy = "second" Then
                            ' Only a "second" call carries a second position, and a value that is
                            ' not numeric becomes -1.
                            If IsNumeric(Request.Form("r2")) Then
                                iR2 = CInt(Request.Form("r2"))
                            Else
                                iR2 = -1
                            End If
                            If IsNumeric(Request.Form("c2")) Then
                                iC2 = CInt(Request.Form("c2"))
                            Else
                                iC2 = -1
                            End If
                        End If
                        Dim oRules As New Rules
                        ' A failed rule stops processing and returns the rule's error number and
                        ' text.
                        If Not oRules.Rule_Apply(useBy, sRuleId, Nothing, thisConn, mRm, moBaseBook, bPostBack, bRtnExpand, mbFirst, iT, iR, iC, iR2, iC2) Then
                            miErrNum = oRules.errNumber : msErrMsg = oRules.errDesc
                            mbHasError = True
                            Exit Try
                        Else
                            ' A "second" call always ends here with the expand reply, so charts,
                            ' formats and validation are not run for it.
                            If useBy = "second" Then bRtnExpand = True

                            ' Pending operations are read from the local database only when a
                            ' postback is requested and no expand is returned.
                            If Not bRtnExpand And bPostBack Then hOps = localDB.getOpsHash(thisConn.localDba, moBaseBook.BookProp.kk)
                        End If

                    End If

                End If
                If bRtnExpand = True Then Exit Try
                Dim iItemT As Integer, iItemR As Integer, iItemC As Integer
                Dim oCharts As XmlElement = CType(moBaseBook.moTpRoot.GetElementsByTagName("charts").Item(0), XmlElement)
                Dim hChartKeys As New Hashtable
                ' iraw is the number of charts in the template; without a charts node it stays 0,
                ' and both chart passes are skipped.
                Dim iraw As Integer = 0

                If oCharts IsNot Nothing Then
                    iraw = oCharts.ChildNodes.Count
                End If
                ' Each changed cell is checked against the ranges of type-0 chart items; a chart
                ' is exported once, keyed by its "no", and its image id "chartImg{sheet}_{no}" is
                ' returned. The loops stop as soon as every chart has been done.
                If moBaseBook.ArrVResult.Count > 0 And hChartKeys.Count < iraw Then
                    For Each item As Object In moBaseBook.ArrVResult
                        iItemT = CInt(item("t") + 1)
                        iItemR = CInt(item("r"))
                        iItemC = CInt(item("c"))
                        Dim oNodes1 As XmlNodeList = oCharts.SelectNodes("chart[descendant::item[@type=0 and @sheet=" & iItemT & " and @r1<=" & iItemR & " and @r2>=" & iItemR & " and @c1<=" & iItemC & " and @c2>=" & iItemC & "]]")
                        Dim oNode As XmlElement
                        For Each oNode In oNodes1
                            Dim sKey As String = oNode.GetAttribute("no")
                            If Not hChartKeys.ContainsKey(sKey) Then
                                hChartKeys.Add(sKey, sKey)
                                Dim oES As New ESFormat(CType(moBaseBook.moTpRoot.SelectSingleNode("WebContent").SelectSingleNode("sts"), XmlElement))
                                EsMsChart.ExprotOneChartImage(oNode, moBaseBook.ArrV, oES, moBaseBook.moTpRoot)
                                varRes_Rows.Add("chartImg" & oNode.GetAttribute("sheet") & "_" & oNode.GetAttribute("no"))
                                If hChartKeys.Count >= iraw Then Exit For
                            End If
                        Next
                        If hChartKeys.Count >= iraw Then Exit For
                    Next
                End If

                '又一个遍历,检查是否有包含当前单元格
                If bChartNeed And hChartKeys.Count < iraw Then
                    Dim oNodes1 As XmlNodeList = oCharts.SelectNodes("chart[descendant::item[@type=0 and @sheet=" & iT & " and @r1<=" & iR & " and @r2>=" & iR & " and @c1<=" & iC & " and @c2>=" & iC & "]]")
                    Dim oNode As XmlElement
                    For Each oNode In oNodes1
                        Dim sKey As String = oNode.GetAttribute("no")
                        If Not hChartKeys.ContainsKey(sKey) Then
                            hChartKeys.Add(sKey, sKey)
                            Dim oES As New ESFormat(CType(moBaseBook.moTpRoot.SelectSingleNode("WebContent").SelectSingleNode("sts"), XmlElement))
                            EsMsChart.ExprotOneChartImage(oNode, moBaseBook.ArrV, oES, moBaseBook.moTpRoot)
                            varRes_Rows.Add("chartImg" & oNode.GetAttribute("sheet") & "_" & oNode.GetAttribute("no"))
                        End If
                    Next
                End If
                Dim hResultFmt As New Hashtable
                Dim oAllFmtCondition As XmlElement = moBaseBook.moFcsAllRoot
                If oAllFmtCondition IsNot Nothing Then
                    If oAllFmtCondition.ChildNodes.Count <> 0 Then
                        If moBaseBook.ArrVResult.Count > 0 Then
                            '所有有变化过的单元都要判断 必须判断
                            For Each item As Object In moBaseBook.ArrVResult
                                iItemT = CInt(item("t") + 1)
                                iItemR = CInt(item("r"))
                                iItemC = CInt(item("c"))
                                moBaseBook.moCalculator.getFmtConditionByParam(oAllFmtCondition, iItemT, iItemR, iItemC, hResultFmt)
                            Next
                        End If
                        ' Bit 8 also checks the edited cell itself.
                        If bLinkDroplist Then
                            moBaseBook.moCalculator.getFmtConditionByParam(oAllFmtCondition, iT, iR, iC, hResultFmt)
                        End If
                        ' Applies the collected formats to the result table the reply returns.
                        If hResultFmt.Count > 0 Then moBaseBook.moCalculator.appFmtCondition(hResultFmt, moBaseBook.mhResult)
                    End If
                End If

                Dim oDvs As xml.XmlElement = moBaseBook.moDvsAllRoot
                Dim hResultDvs As New Hashtable
                ' With no validation definitions the remaining steps are skipped; this still
                ' counts as success.
                If oDvs Is Nothing OrElse oDvs.ChildNodes.Count = 0 Then Exit Try
                If bCalDataValidation Then
                    moBaseBook.moCalculator.getDataValidationByParam(oDvs, iT, iR, iC, hResultDvs)
                    ' Validation is calculated only for the edited cell, and only when a rule
                    ' covers it.
                    If hResultDvs.Count > 0 Then moBaseBook.moCalculator.calDataValidation(oDvs, moBaseBook.mhResult, iT, iR, iC)
                End If
            Catch ex As Exception
                mbHasError = True
                ' Any exception in the steps is reported as error 239 with the exception's
                ' message.
                miErrNum = 239
                msErrMsg = ex.Message
            End Try
        End If
        ' Saves the book even after an error, so changes made before the failure stay in the
        ' session.
        If moBaseBook IsNot Nothing Then EsWebCore.SaveBookToSession(Me, moBaseBook)

        '输出前端
        Dim str As String = "{isOk:false,errNum:-29,errMsg:'error'}"
        Dim hash As New Hashtable

        ' The reply is errNum and errMsg on error, expand (with postback for "second" calls) on
        ' expand, and otherwise the changed cells in res, with ops and charts only when they are
        ' present.
        hash.Add("isOk", Not mbHasError)
        If mbHasError Then
            hash.Add("errNum", miErrNum)
            hash.Add("errMsg", msErrMsg)
        Else
            If bRtnExpand Then
                hash.Add("expand", True)
                If useBy = "second" Then hash.Add("postback", True)
            Else
                hash.Add("res", moBaseBook.ArrVResult)
                If bPostBack Then hash.Add("ops", hOps)
                If varRes_Rows.Count > 0 Then hash.Add("charts", varRes_Rows)
            End If
        End If

        str = JsonTools.toJson(hash, False)
        Response.AppendHeader("xh-id", getXHID(Request.Headers))
        Response.Write(str)
        Response.Flush()

        ' Response.End ends the request here, so nothing else is written after the JSON.
        Response.End()
        Response.Close()
    End Sub

End Class
End Namespace
