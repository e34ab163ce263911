' Handles a posted request that applies rule sets to a workbook held in session and answers with a
' JSON object. Page_Init takes the book data table from session. Page_Load then rebuilds a
' BaseBook from it and merges the posted cell data. It splits the posted rules into manual and
' dynamic groups, fills rule input variables, and runs manual rules before dynamic ones.
' Afterwards it redraws charts and conditional formats touched by changed cells, saves the book
' back to session and writes the JSON. Failures set mbHasError, miErrNum and msErrMsg instead of
' propagating, so the response carries the error.
Imports ESWeb10.ESWeb10
Imports ESWeb10.ESWeb10.inc
Imports System.Xml
Imports ESCal3

Namespace ESWeb10.ESWeb10
Partial Public Class RequestUrl_applyRules
    Inherits ESBasePage

    Private msT As String
    ''' <summary>
    ''' Sheet number taken from the posted "t" value: the text after its first four characters, plus
    ''' one. A "t" of "xxxx2" gives 3.
    ''' </summary>
    Private miSh As Integer
    Private miR As Integer
    Private miC As Integer

    Private moBaseBook As BaseBook
    ''' <summary>
    ''' These three fields are the error state reported in the JSON. They keep these defaults unless
    ''' a step fails.
    ''' </summary>
    Private mbHasError As Boolean = False
    Private miErrNum As Integer = -1
    Private msErrMsg As String = "error"

    Dim thisBookKey As String
    Dim mhBookDatas As Hashtable


    Protected Sub Page_Init1(sender As Object, e As EventArgs) Handles Me.Init
        ' Init runs before Load, so the session book table is available when Page_Load looks up
        ' the key "k".
        mhBookDatas = Session("bookDatas")
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim servRet As String
        Dim needRequestOp As Boolean
        Dim expandWholeRow As Boolean
        Dim charsHash As Hashtable
        Dim chartArr As ArrayList
        Dim openIds As String
        '取用connInfo
        If Session("conn") Is Nothing Then
            ' Without a connection in session, nothing is computed, but a JSON error with number
            ' 60 is still written.
            mbHasError = True
            miErrNum = 60
            msErrMsg = mRm.GetString("S00272")
        Else
            servRet = "{isOk:false,errNum:-29,errMsg:'error'}"
            needRequestOp = False
            expandWholeRow = False
            chartArr = New ArrayList
            openIds = ""
            Try
                thisBookKey = Request.QueryString("k")
                moBaseBook = New BaseBook(thisConn, mhBookDatas(thisBookKey), True, Nothing, False)
                moBaseBook.moArrV = mainfunc.joinClnArrvToSession(Request.Form("data"), Page, thisBookKey, False)
                msT = Request.Form("t")
                miSh = CDbl(msT.Substring(4, msT.Length - 4)) + 1
                miR = Request.Form("r")
                miC = Request.Form("c")

                Dim flag As String = Request.Form("flag")
                ' The posted "flag" value "beforSaveCase" makes auto-id rules run on the book
                ' before any posted rule set.
                If flag = "beforSaveCase" Then
                    moBaseBook.ApplyRulesOnAutoIdsBeforeSave()
                End If

                Dim rules As String = Request.Form("rules") '//获得规则集

                Dim manualRules As String = ""
                Dim dynRules As String = ""
                Dim dynRuleAxis As String = "" '//轴

                If Not rules Is Nothing AndAlso rules.Length > 0 Then
                    Dim rule As String
                    ' Entries are separated by "|" and each reads id#axis#type. Types 0 and 9 are
                    ' manual. Types 1 to 7, 11 and 12 are dynamic and keep their axis. Any other
                    ' type is dropped. An entry with no "#" assigns manualRules outright,
                    ' replacing ids gathered before it. An entry with exactly two fields throws on
                    ' ruleArr(2) and ends as error 239.
                    Dim rulesArr() As String = rules.Split("|")
                    Dim ruleArr() As String
                    For Each rule In rulesArr
                        ruleArr = rule.Split("#")
                        If ruleArr.Length = 1 Then
                            manualRules = ruleArr(0)
                        Else
                            Select Case ruleArr(2)
                                Case 0, 9
                                    manualRules += "," + ruleArr(0)
                                Case 1, 2, 3, 4, 5, 6, 7, 11, 12
                                    dynRules += "," + ruleArr(0)
                                    dynRuleAxis += "," + ruleArr(1)
                            End Select
                        End If
                    Next
                    ' Every appended id is prefixed with a comma, so the leading one is cut.
                    ' "5#A#0|6#B#3" yields manualRules "5", dynRules "6" and dynRuleAxis "B".
                    If manualRules.StartsWith(",") Then manualRules = manualRules.Substring(1)
                    If dynRules.StartsWith(",") Then dynRules = dynRules.Substring(1)
                    If dynRuleAxis.StartsWith(",") Then dynRuleAxis = dynRuleAxis.Substring(1)
                End If

                '获得Input值
                Dim inputText As String = Request.Form("input")

                Dim xmlDoc As XmlDocument = New XmlDocument
                Dim allInputVars As XmlElement
                Try
                    ' The book's own rule input tree is reused when present. Otherwise the lookups
                    ' below search an empty element, and posted inputs change nothing.
                    If moBaseBook.moRulesInputsRoot IsNot Nothing Then
                        allInputVars = moBaseBook.moRulesInputsRoot
                    Else
                        allInputVars = xmlDoc.CreateElement("allInputVars")
                    End If
                Catch ex As Exception
                    Call errWindow.errDebug(Me, -1922, ex.Message, True)
                    Exit Sub
                End Try

                Dim inputVars As Object
                Dim inputVar As Object
                Dim tmpID As String
                Dim key As String
                Dim value As String
                If inputText <> "" Then
                    ' Each item is id,name,value. A value holding a comma is cut at it, and an
                    ' item with fewer than three fields throws and becomes error 239.
                    inputVars = Split(inputText, ";") '//每一个id变量的形式samnthing,变量名,变量値
                    Dim x As Integer
                    For x = 0 To UBound(inputVars)
                        inputVar = Split(inputVars(x), ",")
                        tmpID = inputVar(0)
                        key = inputVar(1)
                        value = inputVar(2)
                        ' Empty values are skipped so they cannot blank out an existing input.
                        If value <> "" Then '//获得的id如果值为空，则不处理
                            ' Matches an InputVar by name whose parent InputVars carries the
                            ' posted id. XPathLiteral quotes both safely, and names with no
                            ' matching node are ignored.
                            Dim tmpNode As XmlElement = allInputVars.SelectSingleNode("InputVars/InputVar[@name=" & XPathLiteral(key) & " and ../@id=" & XPathLiteral(tmpID) & "]")
                            If tmpNode IsNot Nothing Then
                                tmpNode.InnerText = value
                            End If
                        End If
                    Next
                End If

                Dim rulesEngine As New Rules
                If manualRules <> "" Then
                    ' needRequestOp and expandWholeRow, passed here, are the flags later tested to
                    ' choose the response shape. Exit Try skips the remaining steps, yet the book
                    ' is still saved and the error returned.
                    If Not rulesEngine.Rule_Apply("manualApply", manualRules, allInputVars, thisConn, mRm, moBaseBook, needRequestOp, expandWholeRow, False, -1, -1, -1, -1, -1) Then
                        miErrNum = rulesEngine.errNumber
                        msErrMsg = rulesEngine.errDesc
                        mbHasError = True
                        Exit Try
                    End If
                End If

                '修改规则集的逻辑，按照与excel的链接逻辑来执行
                If dynRules <> "" Then
                    ' The rc file folder is per session: the chart directory plus the login
                    ' session id.
                    Dim rcFilePath As String = Server.MapPath("../chart") & "/" & thisConn.m_stateForEsCore3.loginInfo.sesId
                    Dim rcOpenIds As String = ""
                    Dim tpRoot As XmlElement = Nothing
                    Dim webBook As WebBook = New WebBook(thisConn, thisConn.localDba)
                    webBook.MakeTpRoot(tpRoot, moBaseBook.BookProp)

                    ' The freshly built template root is stored as the old root before
                    ' CreateRcFile runs.
                    moBaseBook.moTpRootOld = tpRoot
                    Dim rcFileName As String = moBaseBook.CreateRcFile(rcFilePath, False, rcOpenIds, dynRules)
                    ' A non-empty rcOpenIds is reported as the error message. The rc files are
                    ' removed first so no leftovers stay in the session folder.
                    If Not String.IsNullOrEmpty(rcOpenIds) Then
                        moBaseBook.DeleteRcFile(rcFilePath)
                        miErrNum = -1
                        msErrMsg = rcOpenIds
                        mbHasError = True
                        Exit Try
                    End If

                    rulesEngine = New Rules
                    ' The rc files are deleted on both the failure and the success path of
                    ' ExecURule.
                    If Not rulesEngine.ExecURule(dynRules, dynRuleAxis, thisConn, mRm, moBaseBook, openIds, rcFileName) Then
                        moBaseBook.DeleteRcFile(rcFilePath)
                        miErrNum = rulesEngine.errNumber
                        msErrMsg = rulesEngine.errDesc
                        mbHasError = True
                        Exit Try
                    End If
                    moBaseBook.DeleteRcFile(rcFilePath)
                End If

                ' The ops table is only loaded when an op was requested and the row is not being
                ' expanded, matching when "ops" is added to the JSON.
                If expandWholeRow = False And needRequestOp = True Then
                    charsHash = localDB.getOpsHash(thisConn.localDba, moBaseBook.BookProp.kk)
                End If

                ' Expanding a whole row skips chart and format work. The JSON then carries only
                ' "expand" and "openIds".
                If expandWholeRow Then
                    Exit Try
                End If
                '*****运算完?,重新计算图表 *****
                '可能原先的规则计算单元格里面确实没有值，但是结果里面有值也得算，而且图表只用值的改变领域
                '1.先看原来的结果里面有没有值
                Dim chartRoot As XmlElement = moBaseBook.moTpRoot.GetElementsByTagName("charts").Item(0)

                Dim tChatHash As New Hashtable ''//记录变化有刷新的charID

                Dim chartCount As Integer = 0
                If chartRoot IsNot Nothing Then
                    chartCount = chartRoot.ChildNodes.Count
                End If

                If moBaseBook.ArrVResult.Count > 0 And tChatHash.Count < chartCount Then
                    For Each oneResult As Object In moBaseBook.ArrVResult
                        Dim tSheet As Integer = oneResult("t") + 1
                        Dim tR As Integer = oneResult("r")
                        Dim tC As Integer = oneResult("c")
                        ' Picks charts that have a type-0 item on the same sheet whose range
                        ' covers the cell. A result with t=0, r=5, c=3 matches an item with
                        ' sheet=1, r1<=5<=r2 and c1<=3<=c2.
                        Dim tempNodes As XmlNodeList = chartRoot.SelectNodes("chart[descendant::item[@type=0 and @sheet=" & tSheet & " and @r1<=" & tR & " and @r2>=" & tR & " and @c1<=" & tC & " and @c2>=" & tC & "]]")
                        For Each node As XmlElement In tempNodes
                            Dim nodeNo As String = node.GetAttribute("no")
                            ' tChatHash ensures each chart is exported once per request. Both
                            ' loops stop early once every chart has been redrawn.
                            If tChatHash.ContainsKey(nodeNo) = False Then
                                tChatHash.Add(nodeNo, nodeNo)
                                Dim tFormat As New ESFormat(moBaseBook.moTpRoot.SelectSingleNode("WebContent").SelectSingleNode("sts"))
                                EsMsChart.ExprotOneChartImage(node, moBaseBook.ArrV, tFormat, moBaseBook.moTpRoot) ' //将chart定义 交由提供 esMsChart服务
                                ' The client receives image ids such as chartImg1_4, built from
                                ' the chart's sheet and no attributes.
                                chartArr.Add("chartImg" & node.GetAttribute("sheet") & "_" & node.GetAttribute("no"))
                                If tChatHash.Count >= chartCount Then Exit For
                            End If
                        Next
                        If tChatHash.Count >= chartCount Then Exit For
                    Next
                End If

                Dim cellFmtConditionHash As New Hashtable
                Dim fcsAllRoot As XmlElement = moBaseBook.moFcsAllRoot
                ' Without any format conditions, the remaining work is skipped and the response is
                ' built from the results as they are.
                If fcsAllRoot Is Nothing OrElse fcsAllRoot.ChildNodes.Count = 0 Then Exit Try
                If moBaseBook.ArrVResult.Count > 0 Then
                    For Each oneResult As Object In moBaseBook.ArrVResult
                        Dim tSheet As Integer = oneResult("t") + 1
                        Dim tR As Integer = oneResult("r")
                        Dim tC As Integer = oneResult("c")
                        ' Conditions for all changed cells are gathered into one hash, then
                        ' applied to mhResult in a single call.
                        moBaseBook.moCalculator.getFmtConditionByParam(fcsAllRoot, tSheet, tR, tC, cellFmtConditionHash)
                    Next
                    If cellFmtConditionHash.Count > 0 Then
                        moBaseBook.moCalculator.appFmtCondition(cellFmtConditionHash, moBaseBook.mhResult)
                    End If
                End If

            Catch ex As Exception
                mbHasError = True
                ' Any unexpected exception inside the block is reported as error 239 with its
                ' message.
                miErrNum = 239
                msErrMsg = ex.Message
            End Try
        End If
        ' The book goes back to session even after an error, as long as it was constructed.
        If moBaseBook IsNot Nothing Then Call SaveBookToSession(Me, moBaseBook)

        '-----------生成json结果数据-----------
        Dim retHash As New Hashtable
        retHash.Add("isOk", Not mbHasError)
        If mbHasError Then
            retHash.Add("errNum", miErrNum)
            retHash.Add("errMsg", msErrMsg)
        Else
            If expandWholeRow Then
                retHash.Add("expand", True)
            Else
                retHash.Add("res", moBaseBook.ArrVResult)
                If needRequestOp Then retHash.Add("ops", charsHash)
                If chartArr.Count > 0 Then retHash.Add("charts", chartArr)
            End If
            ' openIds stays empty unless ExecURule supplied ids.
            retHash.Add("openIds", openIds)
        End If

        servRet = toJson(retHash, False)

        ' Echoes the request's xh-id value so the client can match this reply to its call.
        Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
        Response.Write(servRet)
        Response.Flush()
        Response.End()
        Response.Close()

    End Sub

    ''' <summary>
    ''' Builds an XPath 1.0 string literal, which has no escape character. Text without ' is wrapped
    ''' in single quotes, and text without " in double quotes. Text with both is split by concat, so
    ''' a'b"c becomes concat('a',"'",'b"c'). Nothing becomes ''.
    ''' </summary>
    Friend Shared Function XPathLiteral(ByVal s As String) As String
        If s Is Nothing Then s = ""
        If Not s.Contains("'") Then Return "'" & s & "'"
        If Not s.Contains("""") Then Return """" & s & """"
        Return "concat('" & s.Replace("'", "',""'"",'") & "')"
    End Function

End Class
End Namespace
