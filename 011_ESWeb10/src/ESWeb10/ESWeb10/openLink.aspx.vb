' Turns a click on a linked cell, or a work item or case link, into a target form and transfers
' the request to main.aspx; when it cannot, it closes the browser window. Without an "id" query
' value, it reads the session book, finds the field named by "fld" and builds a parameter array
' from the link's LinkPara and the clicked cell's values. It then redirects to a URL (type 2) or
' to the netdisk page (type 4), or asks cESM for the linked record and checks temporary ACLs
' before building the target path. The r1/c1 fields, moTpRoot and moBaseBook are set in Page_Load
' before GetRealRt and GetVal read them. Every failure jumps to the closeWin label.
Imports System.Web
Imports ADODB
Imports CLDBCommon
Imports ESWeb10.ESWeb10.inc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


Namespace ESWeb10.ESWeb10
Public Class openLink
        Inherits ESBasePage

#Region " Web Form Designer Generated Code "

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#End Region

    Dim thisBookData As BookData
    Dim thisBook As BookProp
    Dim thisBookKey As String
    ''' <summary>
    ''' Session hashtable of BookData keyed by book key; it is loaded in Init so Load can index it
    ''' with the "k" query value.
    ''' </summary>
    Dim mhBookDatas As Hashtable
    ''' <summary>
    ''' Root of the decrypted template XML; GetVal searches it for field coordinates, so it must be
    ''' set before the parameter loop runs.
    ''' </summary>
    Dim moTpRoot As System.Xml.XmlElement
    Dim moBaseBook As BaseBook

    Protected Sub Page_Init1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        mhBookDatas = CType(Session("bookDatas"), Hashtable)
    End Sub

    ''' <summary>
    ''' Row and column of the clicked cell, taken as raw query strings; they are kept as fields
    ''' because GetRealRt builds its range from them rather than from parameters.
    ''' </summary>
    Dim r1 As String
    Dim c1 As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing "fld" converts to 0, which skips the whole link branch; reppath then stays
        ' empty and the page closes.
        Dim fldId As Integer = Request.QueryString("fld")
        Dim reppath As String = ""
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, DebugID.AppServerIIS_SessionOut, mRm.GetString("S00272"), True)
            GoTo closeWin
        End If

        If Request.QueryString("id") Is Nothing Then
            thisBookKey = Request.QueryString("k")
            thisBookData = CType(mhBookDatas(thisBookKey), BookData)
            thisBook = thisBookData.thisBook
            ' The BaseBook wraps this book's data so that GetRealRt can evaluate rules against its
            ' BookProp.
            moBaseBook = New BaseBook(thisConn, mhBookDatas(thisBookKey), False, Nothing, False)

            If Not (Request.QueryString("v") Is Nothing) Then
                Dim v As String = Request.QueryString("v")
                If v.Length > 0 Then
                    Try
                        v = Server.UrlDecode(v)
                        ' The optional "v" value is URL-decoded, merged into the session values
                        ' and assigned to moArrV; any exception here is dropped and the link opens
                        ' with the values already held.
                        moBaseBook.moArrV = mainfunc.joinClnArrvToSession(v, Me.Page, thisBookKey, False)
                    Catch ex As Exception
                    End Try
                End If
            End If
            If fldId > 0 Then

                r1 = Request.QueryString("r")
                c1 = Request.QueryString("c")
                ' Both coordinates must be numeric, because GetVal takes them as Long and
                ' GetRealRt converts them with CInt.
                If r1 Is Nothing OrElse Not IsNumeric(r1) OrElse c1 Is Nothing OrElse Not IsNumeric(c1) Then
                    errWindow.errDebug(Me, DebugID.AppServerIIS_SessionOut, "未指定链接位置。", True)
                    GoTo closeWin
                End If


                Dim repId As String = ""
                Dim ecm As New cESM
                Dim arr, arrf, arrk
                Dim arrv(,) As Object

                ' The cESM instance must be connected before GetLinkCaseRcId is called further
                ' down.
                ecm.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

                Dim oDoc As System.Xml.XmlDocument
                oDoc = New System.Xml.XmlDocument
                ' The template is stored encrypted in the book data and is decrypted here so that
                ' GetVal can read field positions from it.
                oDoc.LoadXml(PubWeb.Decrypt(thisBookData.TpXml, PubWeb.esSec_op.Tpxml))
                moTpRoot = oDoc.DocumentElement

                Dim thisTable As ESRtTable
                Dim thisField As ESRtField

                ' getFldObj fills thisTable and thisField through ByRef; when it returns False it
                ' has already reported the error.
                If Not getFldObj(thisTable, thisField, fldId) Then GoTo closeWin


                ' The first link is the default; for LinkType 3 a rule chooses the real link, and
                ' GetRealRt replaces it through ByRef.
                Dim link As ESRtFldLink = thisField.FldLinks.Item(0)
                If thisField.LinkType = 3 Then
                    If Not Me.GetRealRt(thisField, thisTable, link) Then
                        GoTo closeWin
                    End If
                End If
                ' Each comma-separated entry has the form name=fieldId, optionally followed by
                ' :a:b; for example "cust=12:1:0" yields name "cust", field F12, row 3 "1" and row
                ' 4 "0".
                arr = Split(link.LinkPara, ",")
                If Not IsArray(arr) Then
                    errWindow.errDebug(Me, DebugID.AppServerIIS_ArgueError, "链接参数无效。", True)
                    GoTo closeWin
                End If

                Dim ESRtId As String
                ESRtId = link.LinkRtId
                Dim nArr As Integer = UBound(arr)
                ' Splitting an empty LinkPara gives one empty element, so nArr is set to -1 and
                ' the loop below does not run.
                If nArr = 0 Then
                    If arr(0).length = 0 Then
                        nArr = -1
                    End If
                End If
                Dim oidx As Integer
                oidx = -1
                ' arrv rows: 0 name, 1 base type, 2 value, 3 and 4 flags. Row 5 is not assigned in
                ' this loop, yet GetTransPara uses it as its grouping key. Columns are sized from
                ' the entry count, but oidx counts only the fields that resolve.
                ReDim arrv(5, nArr)
                Dim i As Integer
                For i = 0 To nArr
                    arrf = Split(arr(i), ":")
                    arrk = Split(arrf(0), "=")
                    Dim thisCasef As Long = arrk(1)
                    ' The field is first looked up in the clicked table by key "F" plus its id.
                    ' Otherwise getFldObj searches every table and replaces oT, so GetVal uses
                    ' that table's style.
                    Dim fld As ESRtField = thisTable.Fields.Item("F" & thisCasef)
                    Dim oT As ESRtTable = thisTable
                    If fld Is Nothing Then
                        If getFldObj(oT, fld, thisCasef) Then
                        Else
                            Continue For
                        End If
                    End If
                    If fld Is Nothing Then Continue For
                    oidx = oidx + 1
                    arrv(0, oidx) = arrk(0)

                    arrv(1, oidx) = fld.BaseType
                    arrv(2, oidx) = GetVal(fld, oT.Style, r1, c1)
                    ' Explicit suffix flags win. Otherwise LinkEditMode below 2 gives (1,0), mode
                    ' 4 gives (1,1) and any other mode gives (0,1); for example, mode 3 with no
                    ' suffix stores 0 and 1.
                    If UBound(arrf) > 0 Then
                        arrv(3, oidx) = arrf(1)
                        arrv(4, oidx) = arrf(2)
                    Else
                        Select Case link.LinkEditMode
                            Case Is < 2
                                arrv(3, oidx) = 1
                                arrv(4, oidx) = 0
                            Case 4
                                arrv(3, oidx) = 1
                                arrv(4, oidx) = 1
                            Case Else
                                arrv(3, oidx) = 0
                                arrv(4, oidx) = 1
                        End Select
                    End If
                Next
                ' Type 2 appends each parameter to the target URL as a query value. For example,
                ' "page.aspx" with cust=abc and id=7 becomes "page.aspx?cust=abc&id=7".
                If thisField.LinkType = 2 Then
                    Dim sTemp As String
                    sTemp = link.LinkToUrl
                    If oidx >= 0 AndAlso sTemp.IndexOf("?"c) < 0 Then
                        sTemp = sTemp + "?"
                    End If
                    For i = 0 To oidx
                        If Not sTemp.EndsWith("?") AndAlso Not sTemp.EndsWith("&") Then
                            sTemp = sTemp + "&"
                        End If
                        sTemp = sTemp & arrv(0, i) & "=" & Server.UrlEncode(arrv(2, i))

                    Next
                    Response.Redirect(sTemp)
                    Exit Sub
                End If
                ' Type 4 joins each name and value with no separator into one string, which is
                ' passed URL-encoded as the netdisk "name".
                If thisField.LinkType = 4 Then
                    Dim sTemp As String
                    sTemp = link.LinkToUrl
                    If oidx >= 0 Then
                        For i = 0 To oidx
                            sTemp = sTemp & arrv(0, i) & arrv(2, i)

                        Next
                    End If
                    Response.Redirect("../Appfunc/netdisk.aspx?name=" + HttpUtility.UrlEncode(sTemp) + "&type=link")
                    Exit Sub
                End If
                Dim rcid As String = ""
                Dim bCheck As Boolean
                Dim openWiId As String
                Dim ownerId As Integer
                Dim bFinished As Boolean
                Dim editType As Integer

                ' Resolves the record that matches the parameters and returns its id, the
                ' standard-process flag, the open work item, the owner and the finished state
                ' through ByRef. An empty rcid closes the window for modes 0 and 1, while other
                ' modes go on to open a blank form.
                Dim fResult = ecm.GetLinkCaseRcId(repId, arrv, oidx, link.LinkRtId, rcid, bCheck, openWiId, ownerId, bFinished, link.LinkEditMode)
                If Not fResult Then
                    errWindow.errDebug(Me, DebugID.AppServerIIS_ArgueError, ecm.ErrDescription, True)
                    GoTo closeWin
                Else
                    If Len(rcid) = 0 And link.LinkEditMode < 2 Then GoTo closeWin
                End If

                Dim bOpenR As Boolean
                bOpenR = False
                Dim editStr As String
                Dim existAcl As Boolean

                ' AndAlso binds tighter than OrElse, so mode 0 always enters this branch, and mode
                ' 4 enters only with a record. The record opens read-only, and the viewer ACL is
                ' checked only when CheckAuth is set.
                If link.LinkEditMode = 0 OrElse link.LinkEditMode = 4 AndAlso
                    rcid <> "" Then
                    If link.CheckAuth Then
                        If Not ecm.GetTmpAcl_withUser(ESRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.viewer) Then
                            GoTo closeWin
                        End If
                    End If
                    bOpenR = True
                ElseIf link.LinkEditMode = 2 OrElse link.LinkEditMode = 3 AndAlso rcid = "" OrElse link.LinkEditMode = 4 AndAlso rcid = "" Then
                    If Not ecm.GetTmpAcl_withUser(ESRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.designer) Then
                        GoTo closeWin
                    End If
                Else
                    ' 有编辑授权
                    If Not ecm.GetTmpAcl_withUser(ESRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.caseEditor) Then
                        '没有编辑授权，获取浏览授权
                        If link.CheckAuth Then
                            If Not ecm.GetTmpAcl_withUser(ESRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.viewer) Then
                                GoTo closeWin
                            End If
                        End If
                        bOpenR = True
                    End If
                    ' 无编辑但是有标准流程，以标准流程打开
                    If bCheck Then bOpenR = True
                End If

                ' bOpenR selects flag "R" with isReadOnly 1; otherwise flag "B" with isReadOnly 0.
                If Not bOpenR Then
                    editStr = "B"
                    editType = 0
                Else
                    editStr = "R"
                    editType = 1
                End If


                Session.Item("isLink") = True
                If rcid <> "" Then

                    ' editType 1 is the read-only case. caseEdit is 1 only for a standard process
                    ' with the caseEditor ACL; caseRedo also needs the process to be unfinished
                    ' and owned by the current user.
                    If editType Then
                        '如果是编辑状态, 判断是否有编辑授权
                        existAcl = ecm.GetTmpAcl_withUser(ESRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.caseEditor)
                        reppath = "../Appfunc/main.aspx?repref=" & ESRtId & "&rcId=" & rcid & "&flag=" & editStr & _
                                                        "&aepUrl=" & "rcFrame.aspx" & "&isReadOnly=" & editType & "&caseEdit=" &
                                                         IIf(bCheck AndAlso bOpenR AndAlso existAcl, 1, 0) & "&caseRedo=" &
                                                         IIf(bCheck AndAlso bOpenR AndAlso Not bFinished AndAlso ownerId = thisConn.m_stateForEsCore3.loginInfo.userId, 1, 0) &
                                                         "&openWiId=" & openWiId & "&isLink=1"
                    Else
                        ' GetTransPara stores hidden-field values in the session; hasTransData
                        ' tells the target page whether to read them.
                        Dim TransPara As Boolean = Me.GetTransPara(arrv)

                        reppath = "../Appfunc/main.aspx?repref=" & ESRtId & "&rcId=" & rcid & "&flag=" & editStr & _
                                                        "&aepUrl=" & "rcFrame.aspx" & "&isReadOnly=" & editType & "&isLink=" & "1" & "&hasTransData=" & IIf(TransPara, 1, 0)
                    End If
                Else
                    Dim TransPara As Boolean = Me.GetTransPara(arrv)
                    ' With no record, a blank editable form opens with flag "B".
                    reppath = "../Appfunc/main.aspx?repref=" & ESRtId & "&rcId=" & "" & "&flag=" & "B" & _
                                                            "&aepUrl=" & "rcFrame.aspx" & "&isReadOnly=" & 0 & "&isLink=" & "1" & "&hasTransData=" & IIf(TransPara, 1, 0)

                End If
            End If
        Else '枚举工作项链接
            Dim wiId As String
            Dim ESRtId As String
            Dim repId As String
            ' The id value has the form caseId:workItemId. For example, "55:" opens case 55, ":9"
            ' opens work item 9, and "55" with no colon closes the window.
            Dim workItemId As String = Request.QueryString("id")

            If String.IsNullOrEmpty(workItemId) Then
                GoTo closeWin
            End If
            wiId = ""
            Dim ids = workItemId.Split(":"c)
            If ids.Length < 2 Then
                GoTo closeWin
            End If

            If ids(1).Length > 0 Then
                wiId = ids(1)
                Dim wi As New cWorkItem, wiRepo As New cWorkItemRepo

                wiRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                wi = wiRepo.GetOne(wiId)

                ESRtId = wi.RtId
                repId = wi.RcId

                reppath = "../Appfunc/main.aspx?repref=" & ESRtId & "&wiId=" & wiId & "&flag=" & "B" & _
                               "&aepUrl=" & "rcFrame.aspx" & "&isReadOnly=" & 0 & "&rcid=" & repId
                ' dowi=1 tells main.aspx to open the form through this work item.
                reppath += "&dowi=1"
            Else

                Dim rpCse As New cRepCase, rpRepo As New cRepCaseRepo
                rpRepo.Connect(thisConn.m_stateForEsCore3, "", "")

                wiId = ids(0)
                rpCse = rpRepo.GetOne(wiId)
                ' A repository error leaves reppath empty, so the check below closes the window.
                If rpRepo.ErrNumber = 0 Then
                    If String.IsNullOrEmpty(rpCse.RtId) Then GoTo closeWin
                    ESRtId = rpCse.RtId
                    reppath = "../Appfunc/main.aspx?repref=" & ESRtId & "&rcId=" & wiId & "&flag=" & "B" & "&aepUrl=" & "rcFrame.aspx" & "&isReadOnly=" & 0 & "&isLink=1&showErr=" & True
                End If
                rpCse = Nothing

            End If
        End If

        If String.IsNullOrEmpty(reppath) Then
            GoTo closeWin
        End If
        ' Server.Transfer runs main.aspx within this request. Exit Sub keeps the success path from
        ' falling into closeWin.
        Server.Transfer(reppath)
        Exit Sub
closeWin:
        ' window.opener is cleared before close() so that script is allowed to close the window.
        Response.Write("<script type='text/javascript' language='javascript'>window.opener=null;window.close()</script>")
    End Sub

    ''' <summary>
    ''' Sets up a rule agent with the current book's context and registers the clicked cell as a
    ''' report variable. It then runs the rule named by OpCondSpecLinkRt. The first column of the
    ''' first result row is the key into FldLinks, and a match replaces link. An error, an empty
    ''' result or an unknown key returns False.
    ''' </summary>
    Private Function GetRealRt(f As ESRtField, t As ESRtTable, ByRef link As ESRtFldLink) As Boolean
        Dim oRuleAgent As New cRuleAgent
        oRuleAgent.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        oRuleAgent.InitForApp(moBaseBook.BookProp.RtId, thisConn.m_stateForEsCore3.loginInfo.userId, moBaseBook.BookProp.RcId, _
                                moBaseBook.BookProp.kk, moBaseBook.BookProp.wftName, Nothing, Nothing)

        ' Any table style other than 1 counts as having a title row.
        Dim hasTitle As Boolean = t.Style <> 1
        Dim rng As New xlRng
        ' A single-cell range at the clicked row and column on the table's sheet.
        rng.setRng(CInt(r1), CInt(c1), CInt(r1), CInt(c1), t.SheetId)

        Dim oRules = New Rules(moBaseBook)
        ' 有2个setrange。在内部都要判断impt风格的特殊赋值（需要加上标题）
        oRules.Rule_GetRepVar(oRuleAgent.getRepVar(f.OpCondSpecLinkRt), t.Id, hasTitle, rng, True)


        Dim ors As CLDBCommon.IESRecordset = oRuleAgent.ApplySimple(f.OpCondSpecLinkRt, 0, 1, "", "", "", "", Nothing)
        If oRuleAgent.ErrNumber <> 0 Then
            errWindow.errDebug(Me, DebugID.UserDefine, oRuleAgent.ErrDescription, True)
            Return False
        End If
        If ors Is Nothing OrElse ors.eof Then
            Return False
        End If

        Dim r As String = ors.fields(0, "")
        Dim oLink = f.FldLinks.Item(r)

        If oLink Is Nothing Then
            Return False
        End If

        link = oLink
        Return True
    End Function

    '判断and填充转传数据，并返回是否有转传数据
    Private Function GetTransPara(ByRef arrPara As System.Array) As Boolean
        Dim ht As New Hashtable
        For i As Integer = 0 To arrPara.GetLength(1) - 1
            If arrPara(4, i) = 1 Then '隐藏字段的转传数据

                If ht.ContainsKey(arrPara(5, i)) Then
                    Dim al = CType(ht(arrPara(5, i)), ArrayList)
                    al.Add(arrPara(2, i))
                Else
                    Dim al = New ArrayList()
                    ht.Add(arrPara(5, i), al)
                    al.Add(arrPara(2, i))
                End If
            End If
        Next
        If ht.Count > 0 Then
            Session.Item("TransPara") = ht
        End If
        Return ht.Count > 0
    End Function

    ''' <summary>
    ''' Loads every table of the current book's RtId and searches their fields linearly for fldId.
    ''' Because t and f are ByRef, the caller's variables are overwritten even when the search
    ''' fails; the error is reported before False is returned.
    ''' </summary>
    Private Function getFldObj(ByRef t As ESRtTable, ByRef f As ESRtField, ByVal fldId As Long) As Boolean
        Dim i, j As Integer
        Dim tableRepo = New ESRtTableRepo()

        tableRepo.ConnectLocal(thisConn.localDBKey, "")
        Dim tables = tableRepo.GetAll(thisBook.RtId, True, False, False)

        If tableRepo.ErrNumber <> 0 Then
            errWindow.errDebug(Me, DebugID.GetFldLinkErr, tableRepo.ErrDescription, True)
            Return False
        End If

        Dim fFound = False
        For i = 0 To tables.Count - 1
            t = tables.Item(i)
            For j = 0 To t.Fields.Count - 1
                f = t.Fields.Item(j)
                If f.Id = fldId Then
                    fFound = True
                    Exit For
                End If
            Next
            If fFound Then Exit For
        Next
        If Not fFound Then
            errWindow.errDebug(Me, DebugID.AppServerIIS_ArgueError, "链接字段无效。", True)
        End If
        Return fFound
    End Function

    ''' <summary>
    ''' Reads the field's value from the book's ArrV at sheet index SheetId - 1. The table style
    ''' decides which coordinates come from the template and which from the clicked cell; an unknown
    ''' field returns VariantType.Empty.
    ''' </summary>
    Function GetVal(ByRef f As ESRtField, style As CESEnum_TabStyle, r As Long, c As Long)
        Dim i As Integer = f.SheetId - 1

        Dim r1 As Long
        Dim c1 As Long
        Dim fld As System.Xml.XmlElement
        Dim extro As String

        r1 = r
        c1 = c
        fld = moTpRoot.SelectSingleNode("ts/t/f[@i=" & f.Id & "]")
        If fld Is Nothing Then Return VariantType.Empty
        ' simple fixes both coordinates; byRow fixes the column and byCol fixes the row. cross
        ' uses the "hm" attribute: 1 fixes the column and 2 fixes the row. For example, byRow with
        ' template c1=3, clicked at row 7, reads ArrV(sheet)(7)(3).
        If style = CESEnum_TabStyle.simple Then
            r1 = fld.GetAttribute("r1")
            c1 = fld.GetAttribute("c1")
        ElseIf style = CESEnum_TabStyle.byRow Then
            c1 = fld.GetAttribute("c1")
        ElseIf style = CESEnum_TabStyle.byCol Then
            r1 = fld.GetAttribute("r1")
        ElseIf style = CESEnum_TabStyle.cross Then
            extro = fld.GetAttribute("hm")
            If extro = 1 Then
                c1 = fld.GetAttribute("c1")
            ElseIf extro = 2 Then
                r1 = fld.GetAttribute("r1")
            End If
        End If

        Return thisBookData.ArrV(i)(r1)(c1).Item("v")
    End Function

End Class
End Namespace
