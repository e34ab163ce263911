' Saves a case document whose book data is kept in the session, and drives the client-side save
' dialog hosted in the parent window. On the first request, Page_Load copies the query-string
' options into ViewState, loads the template through setInterface/NewRcInfo and runs the
' calculator's data validation. It then does one of four things: a temporary save, sending the
' work item back, an immediate save, or showing the next-task grid so the user can pick handlers
' and post back through btnSave. Each save goes through case_saveBook and then case_saveLast.
' case_saveLast writes the parent-window script, puts the book data back into the session and
' checks the book in. The hidden hidMbHasNextTask field carries across the postback whether the
' grid holds task selections for getNextWfts to read.
Imports System.Data.OleDb
Imports System.Web.UI

Imports System.Xml

Imports System.Drawing

Imports ADODB


Imports System.Web.Configuration

Imports Newtonsoft.Json

Imports System.Web.UI.WebControls

Namespace ESWeb10.ESWeb10
    Public Class Appfunc_preSave
        Inherits ESBasePage


        Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
        Protected WithEvents btnSave As System.Web.UI.HtmlControls.HtmlInputButton
        Protected WithEvents PanelGen As System.Web.UI.WebControls.Panel
        Protected WithEvents txtRtId As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
        Protected WithEvents PanelTime As System.Web.UI.WebControls.Panel
        Protected WithEvents txtTimeDesc As System.Web.UI.WebControls.TextBox
        Protected WithEvents PanelWf As System.Web.UI.WebControls.Panel
        Protected WithEvents GridUser As System.Web.UI.WebControls.DataGrid
        Protected WithEvents hidMbHasNextTask As System.Web.UI.HtmlControls.HtmlInputHidden

        Dim moRcXml As New XmlDocument
        Dim thisBookData As BookData
        Dim thisBook As BookProp
        ''' <summary>
        ''' Map from book key to BookData, shared through the session; the entry for this page's key
        ''' is written back in case_saveLast.
        ''' </summary>
        Dim mhBookDatas As Hashtable
        ''' <summary>
        ''' Reconnected before every use (setInterface, case_saveBook, case_UntreadWi), so no
        ''' connection state is relied on between calls.
        ''' </summary>
        Dim m_oEmNew As New cESM
        ''' <summary>
        ''' Replaced by the repository lookup in NewRcInfo, so the instance created here is only a
        ''' placeholder until setInterface runs.
        ''' </summary>
        Dim moTmp As New cTmp
        Dim moTmpRepo As New cTmpRepo
        ''' <summary>
        ''' Holds the template name that NewRcInfo sets, so it is available to the page during
        ''' Page.DataBind.
        ''' </summary>
        Public a_sRptName As String = ""

        Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
            ' Runs in Init so that both Load and the btnSave postback handler see the session map;
            ' if the session holds no map, the lookup in Page_Load throws and is reported by its
            ' Catch.
            mhBookDatas = Session("bookDatas")
        End Sub

        ''' <summary>
        ''' preSave.aspx
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim sjsThisBookData As String
            ' Without a session connection nothing below can run, so the error is shown and
            ' processing stops before any book data is touched.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If
            Try
                If IsPostBack = False Then
                    '得到要保存的收文档案的bookkey
                    ViewState("thisBookKey") = Request.QueryString("k")
                End If
                '该文档案的bookdata
                Me.thisBookData = mhBookDatas.Item(ViewState("thisBookKey"))
                Me.thisBook = Me.thisBookData.thisBook
                If IsPostBack = False Then
                    If Not mRm Is Nothing Then
                        ' Data binding is done only when the resource manager exists, since bound
                        ' expressions may read resource strings through it.
                        Page.DataBind()
                    End If
                    ViewState("repref") = Request.QueryString("repref")
                    ViewState("rcId") = Request.QueryString("rcId")
                    If Not (Request.QueryString("wiId") Is Nothing) Then
                        ViewState("wiId") = Request.QueryString("wiId")
                    Else
                        ViewState("wiId") = ""
                    End If
                    ' Keeps the raw query string minus the submit action so the return URL built
                    ' in case_saveLast does not repeat it, e.g.
                    ' "k=1&submit=btnSaveTempWi&repref=R" becomes "k=1&repref=R"; the parameter is
                    ' removed only when it is preceded by "&".
                    ViewState("para") = Request.ServerVariables("QUERY_STRING")
                    ViewState("para") = ViewState("para").replace("&submit=" & Request.QueryString("submit"), "")
                    'download此处添加左边隐藏 隐藏标志
                    Dim bLeftHide As Boolean = False
                    ' hide=1 allows the direct save path even when the template asks for a pop-up
                    ' window on save.
                    If Not (Request.QueryString("hide") Is Nothing) Then
                        If Request.QueryString("hide") = "1" Then
                            bLeftHide = True
                        End If
                    End If
                    ' These options default to "" so that the later string comparisons and URL
                    ' concatenation in case_saveLast never meet Nothing.
                    If Not (Request.QueryString("aepUrl") Is Nothing) Then
                        ViewState("aepUrl") = Request.QueryString("aepUrl")
                    Else
                        ViewState("aepUrl") = ""
                    End If
                    If Not (Request.QueryString("flag") Is Nothing) Then
                        ViewState("flag") = Request.QueryString("flag")
                    Else
                        ViewState("flag") = ""
                    End If
                    If Not (Request.QueryString("isReadOnly") Is Nothing) Then
                        ViewState("isReadOnly") = Request.QueryString("isReadOnly")
                    Else
                        ViewState("isReadOnly") = ""
                    End If
                    If Not (Request.QueryString("isLink") Is Nothing) Then
                        ViewState("isLink") = Request.QueryString("isLink")
                    Else
                        ViewState("isLink") = ""
                    End If
                    If Not (Request.QueryString("hasTransData") Is Nothing) Then
                        ViewState("hasTransData") = Request.QueryString("hasTransData")
                    Else
                        ViewState("hasTransData") = ""
                    End If
                    ' The repository must be connected before setInterface, because NewRcInfo
                    ' looks the template up through it.
                    moTmpRepo.Connect(Me.thisConn.m_stateForEsCore3, "", "")
                    ' Loads moTmp and decides whether PanelWf is visible; both results are used by
                    ' the branches below.
                    Me.setInterface()

                    ' Data validation is skipped for a temporary save and for sending the item
                    ' back; any other submit value is validated when the template's CheckValid is
                    ' set.
                    If Request.QueryString("submit") <> "btnSaveTempWi" AndAlso Request.QueryString("submit") <> "btnUntreadWi" Then
                        If Me.moTmp.Prop.CheckValid Then
                            Dim message As New Hashtable
                            Dim _Calculator As ESCalculator = thisBookData.Calculator
                            If _Calculator IsNot Nothing Then
                                _Calculator.appDataValidation(message, Nothing)
                                ' Any validation message stops the save: the message values are
                                ' serialized as a JSON array and handed to the parent's callback
                                ' inside a single-quoted script string.
                                If message.Count <> 0 Then

                                    Dim content As String = JsonTools.toJson(New ArrayList(message.Values), False)
                                    errWindow.innerScript(Me, "window.parent.CallBackCheckDataValidationBeforeSave('" & content & "');", "javascript", "showMsgClientScript", True, 0)

                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                    ' Template flags are copied into ViewState because moTmp is only loaded on the
                    ' first request, while case_saveLast may run later on a btnSave postback.
                    ViewState("popMsgOnSave") = Me.moTmp.Prop.PromptNext
                    ViewState("tmpPropPromptPrint") = Me.moTmp.Prop.PromptPrint
                    ViewState("tmpPropNoPromptAfterSave") = Me.moTmp.Prop.NoPromptAfterSave
                    ViewState("PromptNextSilent") = Me.moTmp.Prop.PromptNextSilent

                    ' Setting the hidden flag to 0 makes getNextWfts return "", so a temporary
                    ' save or a send-back carries no next-task selection.
                    If Me.Request.QueryString("submit") = "btnSaveTempWi" Then
                        Me.PanelWf.Visible = False
                        Me.hidMbHasNextTask.Value = 0
                        Me.case_saveTempWi()
                    ElseIf Me.Request.QueryString("submit") = "btnUntreadWi" Then
                        Me.PanelWf.Visible = False
                        Me.hidMbHasNextTask.Value = 0
                        Me.case_UntreadWi()
                    Else
                        ' Saves at once only when no next-task grid is shown and either the
                        ' template does not pop a window on save or hide=1; otherwise the parent
                        ' is told the dialog is showing and the user finishes through btnSave.
                        If Me.moTmp.Prop.PopWinOnSave = False OrElse bLeftHide Then
                            If Me.PanelWf.Visible = False Then
                                Me.case_save()
                                Exit Sub
                            End If

                        End If
                        sjsThisBookData = ""
                        sjsThisBookData += "window.parent.preSaveDialogIsShow();"
                        sjsThisBookData += putOffDiv()
                        errWindow.innerScript(Me, sjsThisBookData, "javascript", "showMsgClientScript", True, 0)
                    End If


                End If
            Catch ex As Exception
                ' The parent's waiting indicator is hidden before the error is reported, so the
                ' client is not left blocked.
                errWindow.innerScript(Me, putOffDiv, "javascript", "showMsgClientScript", True, 0)
                errWindow.errDebug(Me, 150, ex.Message, True)
            End Try
        End Sub


        ''' <summary>
        ''' Always calls NewRcInfo first, so moTmp and the text boxes are filled even when there is
        ''' no work item and the panel stays hidden.
        ''' </summary>
        Public Sub setInterface()
            Call Me.NewRcInfo()
            Dim dt As DataTable
            Dim rowCount, irow As Integer
            Dim col As DataColumn
            Dim dr As DataRow
            If ViewState("wiId") = "" Or ViewState("wiId") Is Nothing Then
                PanelWf.Visible = False
                Exit Sub
            End If
            Dim prcXml As XmlNode, ptXmls As XmlNodeList, ptXml As XmlElement
            Dim sXml As String = ""
            Me.m_oEmNew.Connect(Me.thisConn.m_stateForEsCore3, "", Me.thisConn.localDBKey)
            ' CheckNextWfts fills sXml with the candidate next tasks; a failure becomes a raised
            ' error, which reaches Page_Load's Catch.
            If Not (Me.m_oEmNew.CheckNextWfts(Me.thisBook.kk, Me.thisBook.RtId, Me.thisBook.RcId, _
                                           Me.thisBook.piId, Me.thisBook.wftId, sXml)) Then
                Err.Raise(Me.m_oEmNew.errNumber, , Me.m_oEmNew.errDescription)
            End If

            ' An empty result means there is no next step to assign, so the panel stays hidden and
            ' the flag keeps its default.
            If sXml.Trim = "" Then
                PanelWf.Visible = False
                Exit Sub
            End If
            Dim oDomNext As New XmlDocument
            Try
                oDomNext.LoadXml(sXml)
            Catch ex As XmlException
                ' Malformed task XML is reported, and the save button is hidden so that no save
                ' can run without a task list.
                errWindow.errDebug(Me, ex.LinePosition, ex.Message, True)
                Me.btnSave.Visible = False
                Exit Sub
            End Try
            prcXml = oDomNext.DocumentElement
            ' Only Task elements that are direct children of the root become rows; with none, the
            ' panel is hidden as for an empty result.
            ptXmls = prcXml.SelectNodes("Task")
            rowCount = ptXmls.Count
            If rowCount = 0 Then
                PanelWf.Visible = False
                Exit Sub
            End If
            dt = New DataTable
            ' Column 0 carries the task name and is filled by index in the loop; the other columns
            ' are looked up by name when each row is bound.
            col = New DataColumn("fld" & 0)
            dt.Columns.Add(col)
            col = New DataColumn("ExceptCom")
            dt.Columns.Add(col)
            col = New DataColumn("Roles")
            dt.Columns.Add(col)
            col = New DataColumn("Depts")
            dt.Columns.Add(col)
            col = New DataColumn("rtId")
            dt.Columns.Add(col)
            col = New DataColumn("tId")
            dt.Columns.Add(col)
            col = New DataColumn("AssignedUsers")
            dt.Columns.Add(col)
            For irow = 0 To rowCount - 1
                dr = dt.NewRow
                ptXml = ptXmls.Item(irow)
                dr(0) = ptXml.GetAttribute("Name")
                dr("ExceptCom") = ptXml.GetAttribute("ExceptCom")
                dr("Roles") = ptXml.GetAttribute("Roles")
                dr("Depts") = ptXml.GetAttribute("Depts")
                ' Every row gets the book's own template id; the remaining values come from
                ' attributes of the Task element, and a missing attribute gives "".
                dr("RtId") = Me.thisBook.RtId
                dr("tId") = ptXml.GetAttribute("Id")
                dr("AssignedUsers") = ptXml.GetAttribute("AssignedUsers")
                dt.Rows.Add(dr)
            Next

            With GridUser
                .Columns(0).HeaderText = mRm.GetString("S00048")
                .Columns(1).HeaderText = mRm.GetString("S00149")
                .HeaderStyle.BackColor = Color.FromName(Application("thBgColor"))
                .DataSource = dt
                .DataBind()
                .Attributes.Add("style", "border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;width:96%;")
            End With
            ' Marks, across the postback, that the grid rows carry user selections; getNextWfts
            ' reads nothing unless this is "1".
            Me.hidMbHasNextTask.Value = 1
        End Sub
        Sub NewRcInfo()
            ' Looks the template up by the repref query value, keyed by template name; an error is
            ' reported, but the fields below are still filled from moTmp.
            Me.moTmp = Me.moTmpRepo.GetOne(ViewState("repref"), CESEnum_KeyName.RtName, False)
            If Me.moTmpRepo.errNumber <> 0 Then
                errWindow.errDebug(Me, Me.moTmpRepo.errNumber - vbObjectError, Me.moTmpRepo.errDescription, True)
            End If
            Me.a_sRptName = Me.moTmp.RtName
            Me.txtRtId.Text = Me.moTmp.RtName
            Me.txtUserName.Text = Me.thisConn.m_stateForEsCore3.loginInfo.userName
            ' Today's date in the server's short date format, for display only.
            Me.txtTimeDesc.Text = Today.ToShortDateString
        End Sub

        Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.ServerClick
            Me.case_save()
        End Sub
        ''' <summary>
        ''' Returns True only when CaseSave succeeds and the record file passes its data check;
        ''' updId and savePrompt are filled ByRef by CaseSave for case_saveLast to use.
        ''' </summary>
        Private Function case_saveBook(Optional ByVal saveTempWi As Boolean = False, _
                                       Optional ByRef updId As String = "", _
                                       Optional ByRef savePrompt As String = "") As Boolean
            Dim bSuc As Boolean = False
            Dim sIgStr As String
            Dim alreadyLockedByMe As Boolean
            Dim docXmlFileName As String
            Dim nextWfts As String
            Me.m_oEmNew.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            alreadyLockedByMe = False
            ' The checkout check applies only to existing books that have a work item; new books
            ' and books without a work item skip it.
            If Me.thisBook.IsNew <> True Then
                If (Not String.IsNullOrEmpty(Me.thisBook.WiId)) Then
                    If Not (Me.m_oEmNew.CheckoutState(Me.thisBook.RcId, Me.thisBook.WiId, Me.thisConn.m_stateForEsCore3.loginInfo.sesId, alreadyLockedByMe)) Then
                        Err.Raise(Me.m_oEmNew.errNumber, , Me.m_oEmNew.errDescription)
                    End If
                    '之前还没有锁定文件，则先提示用户不能进行签章
                    If Not alreadyLockedByMe Then
                        Dim sUserAlertInfo As String = String.Empty
                        sUserAlertInfo += ("alert('" + mRm.GetString("S24575") + "');")
                        sUserAlertInfo += ("parent.handleSaveResponse(""" & System.Web.HttpUtility.JavaScriptStringEncode(Server.UrlDecode(Me.ViewState("aepUrl")) & "?") & ""","""");" & vbCrLf)
                        errWindow.innerScript(Me, sUserAlertInfo, "javascript", "poplist", True, 0)
                        Return False
                    End If
                End If
            End If

            sIgStr = ""
            ' "" when no next-task grid was shown; otherwise the encoded task and user choices
            ' from the grid.
            nextWfts = Me.getNextWfts
            Dim updList As String = ""
            Dim oBaseBook As BaseBook = New BaseBook(Me.thisConn, Me.mhBookDatas(Me.ViewState("thisBookKey")), True, Nothing, False)
            ' SaveSign fails when the signature header content has changed since signing, and the
            ' save is abandoned.
            If Not oBaseBook.SaveSign Then
                '保存时检查电子章头内容是否发生改变
                errWindow.errDebug(Me, -1, "电子签章内容发生改变，请重新签章", True)
                Return False
            End If

            ' A directory per session id under ../chart holds the temporary record file, which
            ' every path after CreateRcFile deletes.
            Dim sFilePath As String = Server.MapPath("../chart") + "/" + thisConn.m_stateForEsCore3.loginInfo.sesId
            Dim checkDataErrMsg As String = ""
            Dim tpRootList As XmlElement = Nothing
            Dim _webbook As New WebBook(Me.thisConn, Me.thisConn.localDba)
            ' The template root built from the current book is handed to BaseBook as the old root
            ' before CreateRcFile builds the record file.
            _webbook.MakeTpRoot(tpRootList, Me.thisBook)
            oBaseBook.moTpRootOld = tpRootList
            docXmlFileName = oBaseBook.CreateRcFile(sFilePath, True, checkDataErrMsg, "")
            ' A non-empty check message means the data failed validation while the file was built;
            ' the file is removed, the message shown, and bSuc stays False.
            If Not String.IsNullOrEmpty(checkDataErrMsg) Then
                oBaseBook.DeleteRcFile(sFilePath)
                errWindow.errDebug(Me, -1, checkDataErrMsg, True)
            Else
                ' CaseSave receives the record file, the next-task string and the temporary-save
                ' flag; it returns values to show back on fields in sIgStr, the ids of affected
                ' items in updList, and updId and savePrompt.
                If Not (Me.m_oEmNew.CaseSave(Me.thisBook.kk, Me.thisBook.RtId, Me.thisBook.RcId, _
                                                    sIgStr, savePrompt, updId, updList, Me.thisBook.IsNew, Me.thisBook.WiId, Me.thisBook.wftId, _
                                                    Me.thisBook.wftName, saveTempWi, 0, nextWfts, Me.thisBook.bWiIsReadOnly, _
                                                    docXmlFileName, "", False)) Then
                    oBaseBook.DeleteRcFile(sFilePath)
                    errWindow.errDebug(Me, Me.m_oEmNew.errNumber, Me.m_oEmNew.errDescription, True)
                    Return False
                End If
                oBaseBook.DeleteRcFile(sFilePath)

                ' Values returned by the save, such as assigned numbers, are written back onto the
                ' form fields.
                If Not String.IsNullOrEmpty(sIgStr) Then
                    oBaseBook.showDataOnFlds(sIgStr, False, True, True, False, False)
                End If
                '向服务器发送消息
                If saveTempWi = False Then
                    ' The current work item is added to the comma-separated update list, and
                    ' notifications go out for every listed item; temporary saves send none.
                    pubfunc.f_appItemToList(Me.thisBook.WiId, updList, ",", True)

                    '生成待办、待发消息
                    Dim myImMsg As New ImMsg
                    myImMsg.SendWiMsg2ESServer(thisConn, updList)

                End If
                bSuc = True
            End If

            Return bSuc
        End Function

        Private Function Invoke3PartyWS(ByVal isNew As Boolean, _
                                   ByVal appConfig As String, _
                                   ByVal oDotoList As XmlDocument) As Boolean
            Dim wfXml As XmlElement
            Dim cfg As XmlElement
            Dim methodName As String
            Dim parameters As XmlNodeList
            Dim parameter As XmlElement
            Dim wis As XmlNodeList
            Dim wi As XmlElement
            If isNew Then
                wis = oDotoList.SelectNodes("todo/wi")
            Else
                wis = oDotoList.SelectNodes("doing/wi")
            End If
            If wis Is Nothing Then
                Exit Function
            End If
            Dim oDom As Object = PubWeb.GetAppConfigXml(Me.Page.Server.MapPath("~") & "\" & appConfig)
            If oDom Is Nothing Then
                Exit Function
            End If
            cfg = CType(oDom.DocumentElement, XmlElement)
            cfg = CType(cfg.SelectSingleNode("/ws"), XmlElement)

            If cfg Is Nothing Then
                Exit Function
            End If
            Dim wsUrl As String = cfg.Attributes("url").Value
            Dim wsProtocol As String = cfg.Attributes("protocol").Value
            If isNew Then
                wfXml = CType(cfg.SelectSingleNode("methods/method[@std='insert']"), XmlElement)
                If wfXml Is Nothing Then
                    Exit Function
                End If
                methodName = wfXml.GetAttribute("name")
                parameters = wfXml.SelectNodes("inparams/param")
            Else
                wfXml = CType(cfg.SelectSingleNode("methods/method[@std='update']"), XmlElement)
                If wfXml Is Nothing Then
                    Exit Function
                End If
                methodName = wfXml.GetAttribute("name")
                parameters = wfXml.SelectNodes("inparams/param")
            End If
            For Each wi In wis
                Dim parsOfWebSvc As New Hashtable
                For Each parameter In parameters
                    If parameter.GetAttribute("field") = String.Empty Then
                        parsOfWebSvc.Add(parameter.GetAttribute("name"), parameter.GetAttribute("def"))
                    Else
                        parsOfWebSvc.Add(parameter.GetAttribute("name"), wi.GetAttribute(parameter.GetAttribute("field")))
                    End If
                Next
                Try
                    ' Errors from one call are swallowed, so a failing item does not stop the
                    ' remaining items.
                    publicCls.InvokeWebServices(wsUrl, methodName, wsProtocol, parsOfWebSvc)
                Catch
                End Try
            Next
        End Function

        Private Sub case_save()
            Dim updId As String = ""
            Dim savePrompt As String = "" '保存出错时的提示信息
            ' On failure the waiting indicator is hidden, and a save started from saveByXl.aspx
            ' also gets an explicit error response through handleSaveResponse.
            If Not case_saveBook(False, updId, savePrompt) Then
                errWindow.innerScript(Me, putOffDiv, "javascript", "showMsgClientScript", True, 0)
                If Me.ViewState("aepUrl") = "saveByXl.aspx" Then
                    Dim script As String
                    script = "parent.handleSaveResponse('', '保存出错');"
                    errWindow.innerScript(Me, script, "javascript", "errorOnSaveCase", True, 0)
                End If
            Else
                errWindow.innerScript(Me, putOffDiv, "javascript", "showMsgClientScript", True, 0)
                ' Success passes CaseSave's updId and prompt on, so case_saveLast shows the
                ' server's message when there is one.
                case_saveLast("", updId, savePrompt, False)
            End If
        End Sub

        Private Sub case_saveTempWi()
            Dim updId As String = ""
            Dim savePrompt As String = "" '保存出错时的提示信息
            Try

                ' Saves with saveTempWi True, so no next tasks are sent and no notifications go
                ' out; a failure or exception cancels the dialog on the client through
                ' goBackAtClient.
                If Not case_saveBook(True, updId, savePrompt) Then
                    errWindow.innerScript(Me, putOffDiv, "javascript", "showMsgClientScript", True, 0)
                    Me.goBackAtClient()
                    Exit Sub
                Else
                    errWindow.innerScript(Me, putOffDiv, "javascript", "showMsgClientScript", True, 0)
                End If
            Catch ex As Exception
                errWindow.innerScript(Me, putOffDiv, "javascript", "showMsgClientScript", True, 0)
                errWindow.errDebug(Me, -852, ex.Message, True)
                Me.goBackAtClient()
                Exit Sub
            End Try
            ' isTempSave True stops case_saveLast from offering printing after the temporary save.
            Me.case_saveLast(mRm.GetString("S00316"), , , True)
        End Sub

        Private Sub case_UntreadWi()
            Dim wiId As String
            Dim bSuc As Boolean = False
            Dim updId As String
            wiId = Me.ViewState("wiId")
            Try
                Me.m_oEmNew.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
                Dim savePrompt As String = ""
                ' BackWorkItem returns the work item without writing the book, so no record file
                ' or validation is involved here.
                If Not Me.m_oEmNew.BackWorkItem(Me.thisBook.WiId, savePrompt, Me.thisBook.RcId, _
                                       Me.thisBook.RtId, Me.thisBook.kk, updId) Then
                    errWindow.innerScript(Me, putOffDiv, "javascript", "showMsgClientScript", True, 0)
                    errWindow.errDebug(Me, Me.m_oEmNew.errNumber, Me.m_oEmNew.errDescription, True)
                    Me.goBackAtClient()
                    Exit Sub
                End If
                errWindow.innerScript(Me, putOffDiv, "javascript", "showMsgClientScript", True, 0)

            Catch ex As Exception
                errWindow.innerScript(Me, putOffDiv, "javascript", "showMsgClientScript", True, 0)
                errWindow.errDebug(Me, -852, ex.Message, True)
                Me.goBackAtClient()
                Exit Sub
            End Try

            ' Only the fixed message is passed on; the prompt from BackWorkItem is not forwarded
            ' to case_saveLast.
            Me.case_saveLast(mRm.GetString("S00317"))


        End Sub
        Private Sub case_saveLast(Optional ByVal msg As String = "", Optional ByVal updId As String = "", Optional ByVal savePrompt As String = "", Optional ByVal isTempSave As Boolean = False)
            Dim bLogoutAfterCommit As Boolean
            Dim outerScript As String
            Dim sPara As String = ""
            ' A server prompt takes priority over msg; with both empty, the default resource
            ' message is used.
            If savePrompt = "" Then
                If msg = "" Then
                    msg = mRm.GetString("S00146")
                End If
            Else
                msg = savePrompt
            End If

            outerScript = ""
            ' Removes navigation-only parameters from the saved query string, and also repref when
            ' the session has none, so the return URL reopens the page cleanly.
            sPara = Me.ViewState("para")
            sPara = sPara.Replace("&ifBack=1", "")
            sPara = sPara.Replace("ifBack=1", "")
            sPara = sPara.Replace("&wiId=" & Me.ViewState("wiId"), "")
            sPara = sPara.Replace("&wiNo=" & Me.ViewState("wiNo"), "")
            If (Session("repref") = "") Then
                sPara = sPara.Replace("&repref=" & Me.ViewState("repref"), "")
                sPara = sPara.Replace("repref=" & Me.ViewState("repref"), "")
            End If
            ' Drops a leading "&" left by the removals, e.g. "repref=R&k=1" with repref removed
            ' becomes "&k=1" and then "k=1".
            If Left(sPara, 1) = "&" Then
                sPara = Mid(sPara, 2)
            End If

            If Me.ViewState("popMsgOnSave") Is Nothing Then
                Me.ViewState("popMsgOnSave") = True
            End If
            Dim confirmLogout As Boolean = False
            If CBool(Me.thisBook.IsNew) AndAlso CBool(Me.ViewState("popMsgOnSave")) = True Then
                confirmLogout = False
            End If

            ' The outer-login flag is read and then cleared, so it affects this save only.
            Dim outerLoginState As String = Session("OuterLoginState")

            Session("OuterLoginState") = Nothing
            ' The message is HTML-encoded, spaces become &nbsp; and every line-break form becomes
            ' <br>; the loop then collapses runs, e.g. "a\r\n\r\nb" gives "a<br><br>b" and then
            ' "a<br>b".
            msg = System.Web.HttpUtility.HtmlEncode(msg).Replace(vbCrLf, "<br>").Replace(" ", "&nbsp;") _
                 .Replace(vbLf, "<br>").Replace(vbCrLf, "<br>").Replace(vbCr, "<br>")

            While InStr(msg, "<br><br>") > 0
                msg = msg.Replace("<br><br>", "<br>")
            End While

            bLogoutAfterCommit = Me.thisBook.bLogoutAfterCommit
            Dim oDocTp As XmlDocument
            Dim wi As XmlElement

            ' Outer logins and templates that log out after commit decide from the decrypted
            ' template's popNext attribute instead of the normal prompt flow.
            If outerLoginState = "1" Or bLogoutAfterCommit Then

                oDocTp = New XmlDocument
                oDocTp.LoadXml(PubWeb.Decrypt(Me.thisBookData.TpXml, PubWeb.esSec_op.Tpxml))
                wi = oDocTp.DocumentElement
                Dim iPopNext As Integer
                ' The attribute must hold an integer; an absent attribute gives "", which cannot
                ' be converted.
                iPopNext = wi.GetAttribute("popNext")
                If (Me.thisBookData.thisBook.IsNew) And Me.ViewState("aepUrl") <> "saveByXl.aspx" Then
                    If iPopNext = 0 Then '不弹出,是保存并退出
                        Me.btnSave.Visible = False
                        outerScript &= "parent.handleSaveOut();" & vbCrLf
                    ElseIf iPopNext <> 0 Then
                        ' A new case with popNext set opens a fresh new-case frame for the same
                        ' template, so the user can enter the next case.
                        sPara &= "&op=newCase"
                        sPara &= "&repref=" & Me.ViewState("repref")
                        outerScript &= "parent.handleSaveResponse(""../index.aspx"",""" & msg & """,""""" & ",""../Main/Framemain.aspx?" & System.Web.HttpUtility.JavaScriptStringEncode(sPara) & """);" & vbCrLf

                    End If
                Else
                    outerScript &= "parent.handleSaveOut();" & vbCrLf
                End If
            Else
                Dim promptPrint As Integer = Me.ViewState("tmpPropPromptPrint")
                ' Printing is offered only outside saveByXl.aspx, for printable books, when the
                ' template's print prompt is nonzero and the save is not temporary.
                Dim bPrintAfterSaveFinish As Boolean = (Me.ViewState("aepUrl") <> "saveByXl.aspx") AndAlso Me.thisBook.canPrintCase AndAlso (promptPrint <> 0) AndAlso Not isTempSave
                ' The pop-up message applies only to new books saved outside saveByXl.aspx with
                ' popMsgOnSave set, which defaults to True above.
                Dim bShouldMsgPopup As Boolean = (Me.thisBookData.thisBook.IsNew And Me.ViewState("aepUrl") <> "saveByXl.aspx") AndAlso CBool(Me.ViewState("popMsgOnSave")) = True
                Dim SaveCaseUrl As String = "'" & System.Web.HttpUtility.JavaScriptStringEncode(Server.UrlDecode(Me.ViewState("aepUrl")) & "?" & sPara) & "'"
                Dim openPrintPage As String = "''"
                Dim bPromptNextSilent As Boolean = Me.ViewState("PromptNextSilent")
                If bShouldMsgPopup Then
                    If bPrintAfterSaveFinish Then
                        msg = msg + "<br>" + mRm.GetString("S00148")
                    End If
                    ' Linked books need their own parameter list rebuilt from ViewState, because
                    ' the stripped query string belongs to the current page.
                    If Not Me.thisBook.IsLink Then
                        openPrintPage = "'" + "main.aspx?" + sPara + "'"
                    Else
                        Session("isLink") = True
                        sPara = "repref=" & Me.ViewState("repref")
                        sPara = sPara & "&flag=" & Me.ViewState("flag")
                        sPara = sPara & "&aepUrl=" & Me.ViewState("aepUrl")
                        sPara = sPara & "&isReadOnly=" & Me.ViewState("isReadOnly")
                        sPara = sPara & "&isLink=" & Me.ViewState("isLink")
                        sPara = sPara & "&hasTransData=" & Me.ViewState("hasTransData")
                        openPrintPage = "'" + "../Appfunc/main.aspx?" + sPara + "'"

                    End If

                    ' The lastKK and lastRepref placeholders in the print URL are replaced with
                    ' this book's kk and template id before the URL is JavaScript-encoded.
                    openPrintPage = "'" & System.Web.HttpUtility.JavaScriptStringEncode(publicCls.ReplaceParams(openPrintPage.Trim("'"c), "lastKK", Me.thisBook.kk, "lastRepref", Me.thisBook.RtId)) & "'"
                ElseIf CBool(Me.ViewState("tmpPropNoPromptAfterSave")) Then

                    ' With no pop-up and NoPromptAfterSave set, the message is cleared so the
                    ' parent shows nothing.
                    msg = ""
                End If
                If bPrintAfterSaveFinish Then
                    confirmLogout = False
                    ' The print prompt value and the pop-up flag, as 1 or 0, are passed so the
                    ' parent can decide whether to print after showing the message.
                    outerScript &= "parent.OpenPrint(" & SaveCaseUrl & ",'" & msg & "','" & updId & "'," & openPrintPage & ",'" & promptPrint & "','" & IIf(bShouldMsgPopup, 1, 0) & "');" & vbCrLf
                Else
                    ' The silent flag is written as the JavaScript literal true or false.
                    outerScript &= "parent.handleSaveResponse(" & SaveCaseUrl & ",'" & msg & "','" & updId & "'," & openPrintPage & "," & bPromptNextSilent.ToString().ToLower() & ");" & vbCrLf

                End If
            End If

            errWindow.innerScript(Me, outerScript, "javascript", "poplist", True, 0)
            ' Book data is stored back in the session so later pages see the state after the save,
            ' before the book is checked in.
            Me.mhBookDatas(Me.ViewState("thisBookKey")) = Me.thisBookData
            Session("bookDatas") = Me.mhBookDatas
            EsWebCore.checkInAtLeave(Me, ViewState("thisBookKey"), confirmLogout, False)

        End Sub

        ''' <summary>
        ''' Returns a script that, unless the parent page is saveByXl.aspx, hides the parent's
        ''' notifier and its waiting indicator.
        ''' </summary>
        Private Function putOffDiv() As String
            Dim str As String
            str &= "if(parent==null || parent==undefined) reutrn;if(parent.location.href.indexOf('saveByXl.aspx')==-1){parent.getNotifier().hide();parent.ES.hidWaiting(false);}"

            Return str
        End Function

        ''' <summary>
        ''' Registers a client call to doCancel, which closes or undoes the save dialog after a
        ''' failure.
        ''' </summary>
        Private Sub goBackAtClient()
            Dim innerScript As String
            innerScript = "doCancel();"
            errWindow.innerScript(Me, innerScript, "JavaScript", "doCancel", False, 1)
        End Sub

        ''' <summary>
        ''' Builds one "tId-user" entry per grid row, taken from the hidden inputs posted back, and
        ''' joins them through f_appItemToList with "|"; returns "" when the grid was not shown.
        ''' </summary>
        Private Function getNextWfts(Optional ByVal saveTemp As Boolean = False) As String
            If Me.hidMbHasNextTask.Value <> "1" Then
                Return ""
            End If
            Dim icount As Integer, i As Integer
            Dim nextTaskList As String = ""

            Dim txtTId As HtmlControls.HtmlInputHidden
            Dim txtUser As HtmlControls.HtmlInputHidden

            icount = Me.GridUser.Items.Count
            For i = 0 To icount - 1

                txtTId = Me.GridUser.Items.Item(i).FindControl("txtTId")
                txtUser = Me.GridUser.Items.Item(i).FindControl("txtUser")
                pubfunc.f_appItemToList(txtTId.Value & "-" & txtUser.Value, nextTaskList, "|", True)

            Next
            Return nextTaskList

        End Function

        Private Sub GridUser_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles GridUser.ItemDataBound
            ' Header and footer items have no txtUser control, so only data rows are wired.
            If e.Item.FindControl("txtUser") Is Nothing Then Exit Sub

            Dim sPopup As String
            Dim btnSelect As HtmlControls.HtmlInputButton
            Dim txtTId As HtmlControls.HtmlInputHidden
            Dim txtUser As HtmlControls.HtmlInputHidden
            Dim txtUserName As TextBox
            txtUser = CType(e.Item.FindControl("txtUser"), HtmlControls.HtmlInputHidden)
            txtUserName = CType(e.Item.FindControl("txtUserName"), WebControls.TextBox)
            ' The row's assigned users are kept in the session under a key that includes the task
            ' id, so they can be read later by that key.
            Session("AssignedUsers_" & e.Item.DataItem("tId")) = e.Item.DataItem("AssignedUsers")
            ' The Select button opens popUp with the client ids of the row's hidden user field and
            ' name box, plus the row's exception, role, department, template and task values.
            sPopup = "javascript:var a=popUp(""" & txtUser.ClientID & """, """ & txtUserName.ClientID & """," & """" & e.Item.DataItem("ExceptCom") & """," & """" & e.Item.DataItem("Roles") & """," & """" & e.Item.DataItem("Depts") & """," & """" & e.Item.DataItem("rtId") & """," & """" & e.Item.DataItem("tId") & """);"
            btnSelect = e.Item.FindControl("btnSelect")
            btnSelect.Attributes.Add("onclick", sPopup)
            txtTId = e.Item.FindControl("txtTId")
            If Not txtTId Is Nothing Then
                ' Stores the task id in the row's hidden field so getNextWfts can pair it with the
                ' chosen user on postback.
                txtTId.Value = e.Item.DataItem("tId")
            End If


        End Sub

        Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
            ' Releases the template object at the end of the request; a postback reads template
            ' flags only from ViewState.
            moTmp = Nothing
        End Sub

    End Class
End Namespace
