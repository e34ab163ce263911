' Expands one table body of a workbook held in the session by rows or columns, then recalculates
' the book and applies fill rules. Page_Init1 loads the session's book table. Page_Load then
' rebuilds a BaseBook from the entry keyed by query string k and finds the clicked field's body in
' the template XML. It expands that body, merges the posted cell data, recalculates the affected
' formulas and applies any rules that are found. Every path ends in makeResult, which writes a
' JSON status and ends the response; the book is saved back to the session unless an exception was
' caught.
Imports ESWeb10.ESWeb10.inc
Imports ESCal3.vbCalc.cParse
Imports ESWeb10.ESWeb10.inc.instBaseBook
Imports ESCal3.Ranges.Rng
Imports ESWeb10.ESWeb10.Rules

Imports System.Xml

Namespace ESWeb10.ESWeb10

    Public Class RequestUrl_expendForm
        Inherits ESBasePage

        ''' <summary>
        ''' These fields carry the error state from Page_Load to makeResult, which reports them; the
        ''' defaults are always overwritten before an error is reported.
        ''' </summary>
        Private mbHasError As Boolean = False
        Private miErrNum As Integer = -1
        Private msErrMsg As String = "error"

        ''' <summary>
        ''' 键值
        ''' </summary>
        ''' <remarks></remarks>
        Private thisBookKey As String

        ''' <summary>
        ''' 账簿数据
        ''' </summary>
        ''' <remarks></remarks>
        Private mhBookDatas As Hashtable

        ''' <summary>
        ''' 账簿
        ''' </summary>
        ''' <remarks></remarks>
        Private moBaseBook As BaseBook

        ''' <summary>
        ''' 扩展行数
        ''' </summary>
        ''' <remarks></remarks>
        Private iFillRows As Integer

        Private sParams As String   '扩展的这一行的公式及行列信息 
        Private sCS As String       '当前点击的公式所在的栏位序号
        Private sCR As String       '当前点击的公式所在的行号
        Private sCC As String       '当前点击的公式所在的列号

        Private sAddNum As String   '添加的数量

        ''' <summary>
        ''' When the session has no table, an empty one is used instead, so the lookup by key in
        ''' Page_Load yields Nothing rather than failing on a null table.
        ''' </summary>
        Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
            If Session("bookDatas") IsNot Nothing Then
                mhBookDatas = CType(Session("bookDatas"), Hashtable)
            Else
                mhBookDatas = New Hashtable()
            End If

        End Sub

        Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

            ' Without a session connection no book can be built, so the request is answered with
            ' error 64 and nothing else runs.
            If Session("conn") Is Nothing Then
                mbHasError = True
                miErrNum = 64
                msErrMsg = mRm.GetString("S00272")
                makeResult()
                Return     '退出 
            End If

            Dim bIsOldVersion As Boolean = False
            Try

                thisBookKey = Request.QueryString("k")

                '从服务器端拿到BaseBook
                moBaseBook = New BaseBook(thisConn, mhBookDatas(thisBookKey), False, Nothing, False)

                sParams = Request.Form("data")

                ' cs arrives as text, and later code adds one to it; VB's numeric + turns "0" into
                ' 1 both in the XPath filter and in iSa.
                sCS = Request.Form("cs")
                sCR = Request.Form("cr")
                sCC = Request.Form("cc")

                sAddNum = Request.Form("num")
                ' CInt throws on a missing or non-numeric fillnum, which ends up in the Catch as
                ' error 239.
                iFillRows = CInt(Request.Form("fillnum"))

                '获取要扩展的目标栏位信息
                Dim sFields As String = Request.Form("flds")

                Dim sExpandType As String = "r"   '扩展主体
                Dim iEndF As Integer '扩展的目标字段所在的主体的行或列的号码


                '获取扩展栏位所在的主体的信息，包括范围信息和扩展方向信息
                Dim oTxNode As XmlElement = CType(moBaseBook.moTsNode.SelectSingleNode("t/f[@sh='" & (sCS + 1) & "' and @r1<=" & sCR & " and " & sCR & "<=@r2 and @c1<=" & sCC & " and " & sCC & "<=@c2 ]"), XmlElement)


                ' The default is row expansion ending at the body's r2; if the XPath lookup above
                ' found no f element whose sheet and r1..r2, c1..c2 rectangle contain the clicked
                ' cell, oTxNode is Nothing and this call raises into the Catch.
                iEndF = CInt(oTxNode.GetAttribute("r2"))

                Dim oForm As XmlElement = CType(oTxNode.ParentNode, XmlElement)

                ' The parent form's s attribute picks the direction: a value of 3, or a value of 4
                ' with hm equal to "2", switches to column expansion ending at c2; any other value
                ' keeps row expansion at r2.
                If CDbl(oForm.GetAttribute("s")) = 3 Then
                    '水平规则表格 
                    sExpandType = "c"
                    iEndF = CInt(oTxNode.GetAttribute("c2"))
                ElseIf CDbl(oForm.GetAttribute("s")) = 4 AndAlso oTxNode.GetAttribute("hm") = "2" Then
                    '自由表格且栏置 
                    sExpandType = "c"
                    iEndF = CInt(oTxNode.GetAttribute("c2"))
                End If


                ' One is subtracted before the value goes to expandForm, e.g. r2 = 10 is passed as
                ' 9.
                iEndF = iEndF - 1

                '扩展栏位及其所在行 
                moBaseBook.expandForm(sExpandType, CLng(sAddNum), iEndF, oForm, True, False)


                '更新ARRV
                Dim aAffectedClns As ArrayList = Nothing

                ' The posted cell data is merged into the book's value array; aAffectedClns starts
                ' as Nothing and is then given to getNeedCalCellsByArrParam to mark formula cells,
                ' and CalFormulas runs only when NeedCalFormulas reports work.
                moBaseBook.moArrV = inc.mainfunc.joinClnArrV(moBaseBook.moArrV, sParams, False, Nothing, aAffectedClns, True, moBaseBook)

                moBaseBook.moCalculator.getNeedCalCellsByArrParam(aAffectedClns, moBaseBook.mhFormulaCells)
                If moBaseBook.NeedCalFormulas Then
                    moBaseBook.CalFormulas()
                End If


                '语法检查并且生成界面
                Dim sErr As String = ""

                ' GetRules writes into sErr, and a non-empty result is the rule text that is
                ' passed to Rule_Apply below; an empty one means no rule is applied.
                Rules.GetRules(sErr, sFields, moBaseBook.moTsNode)

                If sErr.Length > 0 Then

                    '组成rules字符串
                    Dim oRules As New Rules
                    Dim iSa, r1, r2, c1, c2 As Integer

                    ' The rule area starts at the clicked cell; the sheet index is cs plus one,
                    ' the same shift used in the XPath filter.
                    iSa = CInt(sCS + 1)

                    r1 = CInt(sCR)
                    r2 = CInt(sCR)

                    c1 = CInt(sCC)
                    c2 = CInt(sCC)

                    '向后填充
                    If sExpandType = "r" Then
                        ' The fill area runs iFillRows cells along the expansion direction, e.g.
                        ' cr = 5 and fillnum = 3 give rows 5 to 7; with fillnum 0, r2 ends up one
                        ' less than r1.
                        r2 = r1 + iFillRows - 1
                    Else
                        c2 = c1 + iFillRows - 1
                    End If

                    ' A failed rule application records the rules object's error number and text,
                    ' but the book is still saved below.
                    If Not (oRules.Rule_Apply("manualFill", sErr, Nothing, thisConn, mRm, moBaseBook, False, False, False, iSa, r1, c1, r2, c2)) Then
                        miErrNum = oRules.errNumber
                        msErrMsg = oRules.errDesc
                        mbHasError = True
                    End If

                End If

            Catch ex As Exception

                ' Any exception in the steps above is reported as 239 with its message and returns
                ' before the book is saved, so the session keeps the previous book.
                mbHasError = True
                miErrNum = 239
                msErrMsg = ex.Message

                makeResult()
                Return
            End Try

            ' The expanded and recalculated book replaces the session copy so that later requests
            ' see the new rows or columns.
            EsWebCore.SaveBookToSession(Me, moBaseBook)


            makeResult()

        End Sub


        ''' <summary>
        ''' Turns the shared error state into JSON: isOk alone plus the expand flags on success, or
        ''' errNum and errMsg on failure; the xh-id header value comes from getXHID applied to the
        ''' request headers, and Response.End stops further page processing.
        ''' </summary>
        Private Sub makeResult()

            Dim sRtn As String = "{isOk:false,errNum:-29,errMsg:'error'}"
            Dim oJsRtn As New Hashtable()

            oJsRtn.Add("isOk", Not mbHasError)
            If mbHasError Then
                oJsRtn.Add("errNum", miErrNum)
                oJsRtn.Add("errMsg", msErrMsg)
            Else
                oJsRtn.Add("expand", True)
                oJsRtn.Add("expandForm", True)

            End If

            sRtn = JsonTools.toJson(oJsRtn, False)

            Response.AppendHeader("xh-id", getXHID(Request.Headers))
            Response.Write(sRtn)
            Response.Flush()
            Response.End()
            Response.Close()

        End Sub

    End Class

End Namespace
