' Builds the left navigation TreeView for the logged-in user and fills its child group nodes on
' demand. On the first request, Page_Load builds a detached XML menu tree under oMenuRoot in a set
' order: work-item folders, offline fill-in, shortcuts, report, view and dashboard items, then
' outer links. showTree then turns that tree into TreeView nodes that target the "main" frame.
' Menu entries that carry an "expand" attribute become populate-on-demand nodes. Expanding one
' raises TreeNodePopulate, which decodes the node value and adds group nodes built from a
' recordset. The page also writes client script variables (url, iBannerId, and rtId/newFormFlag
' for a default form).
Imports System
Imports System.Data
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports CLDBCommon


Namespace ESWeb10.ESWeb10
Partial Public Class left_begin1
    Inherits ESBasePage

    Private Uid As String

    ''' <summary>
    ''' Owner document for every XmlElement made here. oMenuRoot and moRoot are created from it but
    ''' never appended to it, so they exist only as detached fragments for this request.
    ''' </summary>
    Private m_oXml As New XmlDocument

    ''' <summary>
    ''' Top container for all menu elements; Page_Load creates it before any NewNode or addMenu call
    ''' reaches it.
    ''' </summary>
    Dim oMenuRoot As XmlElement
    ''' <summary>
    ''' Parents for work-item entries. Each is created only when its matching user option is on;
    ''' otherwise it stays Nothing.
    ''' </summary>
    Dim oTodoRoot As XmlElement
    Dim oDoneRoot As XmlElement
    Dim oDoingRoot As XmlElement
    ''' <summary>
    ''' Default form id taken from the user option by isNewForm.
    ''' </summary>
    Dim m_sNewRtId As String
    ''' <summary>
    ''' Set by showTree_tmp when the default form is among the menu items. It stops showTree from
    ''' auto-selecting the first node and makes Page_Load emit scriptNewForm.
    ''' </summary>
    Dim m_bExistNewForm As Boolean
    ''' <summary>
    ''' Item type code (V, Q, TR, ...) of the default form, passed to client script.
    ''' </summary>
    Dim m_sNewFormFlag As String

    ''' <summary>
    ''' Set by GetViewRs and read by setGrpMenu for views, so GetViewRs must run before setGrpMenu
    ''' when isView is True.
    ''' </summary>
    Private moQry As cESQry
    Private moQryRepo As New ESQryRepo
    Private moRoot As XmlElement
    ''' <summary>
    ''' Child collection of the node being expanded. TreeNodePopulate sets it, and setGrpMenu hangs
    ''' its top-level group nodes here.
    ''' </summary>
    Private m_oGrpRootNodes As TreeNodeCollection
    Private m_bUoGot As Boolean = False '用于确定 m_oUserOption是否已经获取过了

    ''' <summary>
    ''' Filled only when feature level is at least 6 and BI is enabled. showTree_tmp drops dashboard
    ''' items unless the URL is non-empty and the id appears as |id| in the list.
    ''' </summary>
    Private m_BIUrl As String = ""
    Private m_DashBoardIdList As String = ""

    ''' <summary>
    ''' Stored as the integer "img" attribute and mapped to an icon in showTree. none is -1, folder
    ''' 0, up to biDashBoard 10, so wiTodonoread is 9, the literal ShowTree_Wi writes directly.
    ''' </summary>
    Enum imgType
        none = -1
        folder
        report
        rptReadonly
        rptQueryonly
        view
        wiTodo
        wiHavedone
        waitLoading
        word
        wiTodonoread
        biDashBoard
    End Enum
    ''' <summary>
    ''' Starts as True. It gates every "expand" attribute, so populate-on-demand nodes exist only
    ''' while it is set.
    ''' </summary>
    Dim bIE As Boolean = True

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' With the license flag at 1, the response ends before any output.
        If Session("BeyondLicense") = 1 Then
            Response.End()
        End If
        If Session("conn") Is Nothing Then Return
        If Not IsPostBack Then
            ' The dashboard id list is fetched only when a BI URL was actually produced.
            If thisConn.feature >= 6 Then
                Dim oHomeRepo As New ESHomeRepo
                oHomeRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                Dim oHome = oHomeRepo.GetOne(True)
                If oHome.UseBI Then
                    m_BIUrl = oHome.GetBIUrl(thisConn.m_stateForEsCore3.server)
                    If Not String.IsNullOrEmpty(m_BIUrl) Then
                        m_DashBoardIdList = BIHelper.GetDashBoardIdList(thisConn.m_stateForEsCore3)
                    End If
                End If
            End If
            Uid = thisConn.m_stateForEsCore3.loginInfo.userId

            Page.DataBind()
            Session("target") = "main"

            ' The tree is built only when a session bannerId exists and is not -1. The
            ' query-string override below applies only after this check passes.
            If Session("bannerId") Is Nothing Then Return
            If Session("bannerId") Is Nothing OrElse Session("bannerId") = -1 Then Return

            If Request.QueryString("bannerId") IsNot Nothing Then
                Session("bannerId") = Request.QueryString("bannerId").ToString()
            End If
            ' Clears old nodes and sets the "main" frame as the default target before anything is
            ' added.
            InitTree()
            oMenuRoot = m_oXml.CreateElement("menus")

            Dim sPreScript As String = ""

            If thisConn.HasWorkFlow Then
                If GetUserOption().ShowTodo Then
                    oTodoRoot = NewNode(oMenuRoot, mRm.GetString("S00009"), "../main/todolist.aspx")
                End If
                If GetUserOption().ShowDoneWi <> CESEnum_ShowDoneWi.NoneDoneWi Then
                    oDoneRoot = NewNode(oMenuRoot, mRm.GetString("S00002"), "../Appfunc/havedone.aspx")
                End If
                If GetUserOption().ShowDoing Then
                    oDoingRoot = NewNode(oMenuRoot, mRm.GetString("S00185"), "../Appfunc/doing.aspx")
                End If
                ' A failed work-item load stops the page build, so no tree is rendered.
                If ShowTree_Wi() = False Then Return
                sPreScript = "var url="""";"
                If GetUserOption().ShowTodo Then
                    sPreScript = "var url=""todolist.aspx"";"
                ElseIf GetUserOption().ShowDoneWi <> CESEnum_ShowDoneWi.NoneDoneWi Then
                    sPreScript = "var url=""../Appfunc/haveDone.aspx"";"
                ElseIf GetUserOption().ShowDoing Then
                    sPreScript = "var url=""../Appfunc/doing.aspx"";"
                End If
            End If

            Dim oNodeTmp As XmlElement
            ' The offline fill-in folder needs bIE, no replacer mode and the option turned on. It
            ' always gets exactly two report children.
            If bIE AndAlso Not thisConn.workByReplacer AndAlso GetUserOption().ShowOffLineFillIn Then
                oNodeTmp = NewNode(oMenuRoot, mRm.GetString("S00001"))
                NewNode(oNodeTmp, mRm.GetString("S00278"), "../Appfunc/downloadXl.aspx", imgType.report)
                NewNode(oNodeTmp, mRm.GetString("S00184"), "../Appfunc/saveByXl.aspx", imgType.report)
            End If
            If Not thisConn.workByReplacer AndAlso GetUserOption().ShowQuickFillInWeb Then
                oNodeTmp = NewNode(oMenuRoot, mRm.GetString("S549"), "../Appfunc/shortCuts.aspx", imgType.folder)
            End If
            ' Adds reports, views and dashboards and decides m_bExistNewForm, which the next step
            ' and showTree both read.
            If showTree_tmp() = False Then Return

            If m_bExistNewForm Then
                scriptNewForm()
            End If

            ' Outer links are skipped entirely in replacer mode; a load failure aborts rendering.
            If Not thisConn.workByReplacer AndAlso Not ShowTree_OuterLink() Then Return

            showTree(tvTreeView.Nodes, oMenuRoot)
            sPreScript = sPreScript & "var iBannerId=" & CStr(Session("bannerId")) & ";"
            errWindow.innerScript(Me, sPreScript, "JavaScript", "showMsgClientScript", False, 0)

        End If

    End Sub

    Private Sub InitTree()
        With Me.tvTreeView
            .Target = "main"
            .Nodes.Clear()
        End With
    End Sub

    ''' <summary>
    ''' Copies sChar character by character, keeping only those whose Trim is non-empty, so " a b "
    ''' becomes "ab". The result accumulates in the function name, so empty input returns Nothing.
    ''' </summary>
    Private Function ClearSpaceChar(ByVal sChar As String)
        Dim i As Integer
        Dim tmpChar As String
        For i = 1 To Len(sChar)
            tmpChar = Mid(sChar, i, 1)
            If tmpChar.Trim <> "" Then
                ClearSpaceChar = ClearSpaceChar & tmpChar
            End If
        Next i
    End Function

    ''' <summary>
    ''' Turns "name|value||name|value" pairs into query-string text. A value equal to resource
    ''' S00630, or numeric and equal to 1, is replaced by the user's login name. Every pair must
    ''' contain a "|", or bPara(1) is out of range.
    ''' </summary>
    Private Function GetParas(ByVal sPath As String, ByVal sPara As String) As String
        Dim aPara() As String
        Dim bPara() As String
        ' Empty parameters add nothing to the URL.
        If sPara = "" Then GetParas = "" : Exit Function

        aPara = Split(sPara, "||")
        Dim i As Integer
        For i = 0 To aPara.Length - 1
            bPara = Split(aPara(i), "|")
            If bPara(1) = mRm.GetString("S00630") Then
                bPara(1) = thisConn.UserLoginName
            ElseIf IsNumeric(bPara(1)) AndAlso CType(bPara(1), Double) = 1 Then
                bPara(1) = thisConn.UserLoginName
            End If
            Dim sPa As String
            sPa = bPara(0) & "=" & bPara(1)
            ' GetParas starts as Nothing, which compares equal to "", so the first pair is taken
            ' without a leading "&".
            GetParas = IIf(GetParas = "", sPa, GetParas & "&" & sPa)
        Next

        ' Picks the separator from sPath. No "?" prefixes "?", a trailing "?" adds nothing, and an
        ' existing query gets "&". With sPath "h/p" and sPara "a|1||b|x" the result is
        ' "?a=<login>&b=x".
        If InStr(1, sPath, "?") > 0 Then
            If sPath.IndexOf("?") = Len(sPath) - 1 Then
                GetParas = IIf(GetParas = "", "", GetParas)
            Else
                GetParas = IIf(GetParas = "", "", "&" & GetParas)
            End If
        Else
            GetParas = IIf(GetParas = "", "", "?" & GetParas)
        End If

    End Function

    ''' <summary>
    ''' Finds or creates the folder chain named by comma-separated sFullDirectory, then appends the
    ''' leaf item under its last folder. An empty directory falls into the default folder named by
    ''' resource S00003.
    ''' </summary>
    Public Sub addMenu(ByVal sFullDirectory As String, ByVal menuName As String, ByVal img As imgType, ByVal url As String, Optional ByVal rtId As String = "", Optional ByVal isView As Boolean = False)
        If sFullDirectory = "" Then sFullDirectory = mRm.GetString("S00003")
        Dim menuS() As String
        Dim aTemp() As String
        Dim iIndex As Integer
        Dim iTotal As Integer
        Dim oTmp As XmlElement

        ' Folders are matched anywhere below the root by their cumulative path attribute.
        ' XPathLiteral quotes the path so apostrophes cannot break the expression.
        Dim oMenuP As XmlElement = oMenuRoot.SelectSingleNode("descendant::menu[@path=" & RequestUrl_applyRules.XPathLiteral(sFullDirectory) & "]")

        If oMenuP Is Nothing Then
            ' A single-segment directory becomes a folder directly under the root whose path
            ' equals its name.
            If sFullDirectory.IndexOf(",") < 0 Then
                oTmp = NewNode(oMenuRoot, sFullDirectory, "", imgType.none, sFullDirectory)
                oMenuP = oTmp
            Else
                menuS = sFullDirectory.Split(",")
                iTotal = UBound(menuS)
                Dim sMenuName As String
                ' Walks the segments, keying each level by its cumulative path. For "A,B,C" it
                ' looks for "A" under the root, "A,B" under A and "A,B,C" under A,B, creating only
                ' the missing levels.
                For iIndex = 0 To iTotal
                    sMenuName = menuS(iIndex)
                    If iIndex = 0 Then oMenuP = oMenuRoot

                    ReDim aTemp(iIndex)
                    Array.Copy(menuS, 0, aTemp, 0, iIndex + 1)
                    sFullDirectory = Join(aTemp, ",")
                    oTmp = oMenuP.SelectSingleNode("menu[@path=" & RequestUrl_applyRules.XPathLiteral(sFullDirectory) & "]")
                    If oTmp Is Nothing Then
                        oTmp = NewNode(oMenuP, sMenuName, "", imgType.none, sFullDirectory)
                    End If
                    oMenuP = oTmp
                Next
            End If
        End If


        oTmp = NewNode(oMenuP, menuName, url, img)
        ' The expand value is "grpNode0_<rtId>" for tables or "grpNode3_<rtId>" for views.
        ' TreeNodePopulate reads the digit after "grpNode" to choose the data source.
        If bIE AndAlso rtId <> "" Then '只在浏览器是ie时才有
            oTmp.SetAttribute("expand", IIf(isView = False, "grpNode0", "grpNode3") & "_" & rtId)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Recursively mirrors the XML menu tree into nodes, depth first, preserving child order.
    ''' </summary>
    Sub showTree(ByVal nodes As TreeNodeCollection, ByVal oMenuRoot As XmlElement)
        If oMenuRoot.ChildNodes.Count = 0 Then Return
        Const iNodeId As Integer = -1
        Dim iImg As imgType = imgType.folder
        Dim oTmp As XmlElement
        Dim oNode As TreeNode
        Dim sImgUrl As String
        Dim sNav As String = ""
        Dim sNavCurr As String = ""

        For Each oTmp In oMenuRoot.ChildNodes()
            oNode = New TreeNode()
            oNode.Text = oTmp.GetAttribute("text")
            ' Only the first top-level node gets selected, because tvTreeView.Nodes is empty only
            ' before it is added, and only when no default form will be opened.
            If Not m_bExistNewForm AndAlso tvTreeView.Nodes.Count = 0 Then oNode.Selected = True
            oNode.Value = oTmp.GetAttribute("id")
            oNode.Expanded = False

            ' NewNode always writes a url attribute, possibly empty, so the Else branch covers
            ' elements from other sources.
            If Not oTmp.Attributes.GetNamedItem("url") Is Nothing Then
                sNavCurr = oTmp.GetAttribute("url")
            Else
                sNavCurr = ""
            End If

            ' A URL plus children or expand gives SelectExpand, and a URL alone gives Select. No
            ' URL gives Expand when children or expand are present, and None otherwise.
            If sNavCurr <> "" Then
                oNode.SelectAction = IIf(oTmp.ChildNodes.Count > 0 OrElse oTmp.HasAttribute("expand"), TreeNodeSelectAction.SelectExpand, TreeNodeSelectAction.Select)
            Else
                oNode.SelectAction = IIf(oTmp.ChildNodes.Count > 0 OrElse oTmp.HasAttribute("expand"), TreeNodeSelectAction.Expand, TreeNodeSelectAction.None)
            End If
            ' An expandable node's value becomes "<expand>|<url>", e.g.
            ' "grpNode0_12|../Appfunc/rcFrame.aspx?repref=12&flag=TR". TreeNodePopulate splits it
            ' back on "|".
            If oTmp.HasAttribute("expand") Then
                oNode.PopulateOnDemand = True
                oNode.Value = oTmp.GetAttribute("expand") & "|" & sNavCurr
            End If

            If sNavCurr <> "" Then
                ' A value "EsOuterLink,1,<url>" opens the third comma-separated part in a new
                ' window. If the second part is not "1", the whole string stays as the link.
                If sNavCurr.IndexOf(",") >= 0 Then
                    If sNavCurr.Split(",")(0) = "EsOuterLink" AndAlso sNavCurr.Split(",").Length >= 3 Then
                        If sNavCurr.Split(",")(1) = "1" Then
                            oNode.Target = "_blank"
                            sNavCurr = sNavCurr.Split(",")(2)
                        End If
                    End If
                End If
                oNode.NavigateUrl = sNavCurr
            End If
            If Not oTmp.Attributes.GetNamedItem("img") Is Nothing Then
                iImg = CType(CType(oTmp.GetAttribute("img"), Integer), imgType)
            Else
                iImg = imgType.none
            End If
            Select Case iImg
                Case imgType.none
                    sImgUrl = ""
                Case imgType.folder
                    sImgUrl = "../images/i03.gif"
                Case imgType.report
                    sImgUrl = "../images/template.ico"
                Case imgType.rptReadonly
                    sImgUrl = "../images/readonly_template.ico"
                Case imgType.rptQueryonly
                    sImgUrl = "../images/query_template.ico"
                Case imgType.view
                    sImgUrl = "../images/workbench_query.ico"
                Case imgType.wiTodo
                    sImgUrl = "../images/to-do.ico"
                Case imgType.wiHavedone
                    sImgUrl = "../images/done.ico"
                Case imgType.waitLoading
                    sImgUrl = "../images/nodes-loader.gif"
                Case imgType.word
                    sImgUrl = "../images/Word.png"
                Case imgType.wiTodonoread
                    sImgUrl = "../images/to-do-noread.ico"
                Case imgType.biDashBoard
                    sImgUrl = "../images/chart.png"
            End Select
            If sImgUrl <> "" Then
                oNode.ImageUrl = sImgUrl
            End If

            nodes.Add(oNode)
            ' Children are built after the parent is added, so they attach to the node that is now
            ' in the tree.
            If oTmp.ChildNodes.Count > 0 Then
                showTree(oNode.ChildNodes, oTmp)
            End If
        Next

    End Sub


    ''' <summary>
    ''' Appends a "menu" element to PNode with text, path, url, img and id attributes. img defaults
    ''' to -1 (none) and id to -1; a Nothing or empty url is stored as "".
    ''' </summary>
    Private Function NewNode(ByRef PNode As XmlElement, ByVal text As String, Optional ByVal url As String = "", Optional ByVal img As imgType = -1, Optional ByVal path As String = "", Optional ByVal tId As Long = -1) As XmlElement
        Dim oNode As XmlElement = m_oXml.CreateElement("menu")
        PNode.AppendChild(oNode)
        oNode.SetAttribute("text", text)
        oNode.SetAttribute("path", path)
        If url Is Nothing OrElse url.Length = 0 Then url = ""
        oNode.SetAttribute("url", url)
        oNode.SetAttribute("img", img)
        oNode.SetAttribute("id", tId)
        Return oNode
    End Function

    Private Function ShowTree_Wi() As Boolean
        Dim iState As CESEnum_wiState = CESEnum_wiState.ALLWorkitem
        Dim currentShowdonewi As inc.CesEnum_ShowDoneWiType = GetUserOption().ShowDoneWi

        If Not GetUserOption().ShowTodo AndAlso GetUserOption().ShowDoneWi = CESEnum_ShowDoneWi.NoneDoneWi Then
            Return True
        End If

        ' Both lists shown loads all items; otherwise only the state that is shown.
        If GetUserOption().ShowTodo AndAlso GetUserOption().ShowDoneWi <> CESEnum_ShowDoneWi.NoneDoneWi Then
            iState = CESEnum_wiState.ALLWorkitem
        ElseIf GetUserOption().ShowTodo Then
            iState = CESEnum_wiState.wiTodo
        ElseIf GetUserOption().ShowDoneWi <> CESEnum_ShowDoneWi.NoneDoneWi Then
            iState = CESEnum_wiState.wiHaveDone
        End If

        Dim oAllWi As New cMenus
        Dim oWiRepo As New cMenuRepo
        oWiRepo.Connect(thisConn.m_stateForEsCore3)
        oAllWi = oWiRepo.GetWiTree(thisConn.m_stateForEsCore3.loginInfo.userId, iState, thisConn.m_stateForEsCore3.loginInfo.agentId, 0, "", , Session("bannerId"))

        If oWiRepo.ErrNumber <> 0 Then
            errWindow.errDebug(Me, oWiRepo.ErrNumber, oWiRepo.ErrDescription)
            Return False
        End If

        Dim oWiNode As XmlElement


        Dim iImg As imgType
        Dim bHasGrp As Boolean
        Dim dicTotaltodo As New Dictionary(Of String, Integer)
        Dim totaltodo As Integer = 0
        Dim readCount As Integer = 0

        Dim oSub As XmlElement
        Dim root As XmlElement
        Dim sNavCurr As String
        Dim sNavPath As String = ""
        Dim sNavCurrPath As String = ""

        Dim rtShortSr As String = ""

        Dim rtShortSrCurr As String
        Dim wiState As CESEnum_wiState
        Dim sMenuPath As String
        Dim sMenuPathComp As String = ""

        Dim repref As String
        Dim tid As Integer
        Dim rNames As String()
        Dim rName As String
        Dim ftWi As New CESType_ESMenuItem

        For i As Integer = 0 To oAllWi.Count - 1
            ftWi = oAllWi(i)
            wiState = CType(ftWi.Menu, CESEnum_wiState)
            ' The part of Id before the first "-" is split on "/" into repref and tid, so "7/12-3"
            ' gives repref "7" and tid 12.
            rNames = Split(ftWi.Id, "-")(0).Split("/"c)
            repref = rNames(0)
            tid = CType(rNames(1), Integer)
            rName = ftWi.Name
            sNavCurr = ftWi.Path
            sMenuPath = ftWi.Menu
            bHasGrp = ftWi.HasGrp
            ' MenuPath is used as a number here: it appears in the label, is compared with
            ' ReadCount and is summed below.
            rtShortSrCurr = rName & " (" & ftWi.MenuPath & ")"
            readCount = ftWi.ReadCount

            If wiState = CESEnum_wiState.wiTodo Then
                root = oTodoRoot
                sNavCurrPath = "../main/todolist.aspx?tid1=" & tid & "&repref=" & repref
                sNavPath = "../main/todolist.aspx?tid1=0" & "&repref=" & repref
                If ftWi.MenuPath > readCount Then
                    iImg = imgType.wiTodonoread
                Else
                    iImg = imgType.wiTodo
                End If
            Else
                root = oDoneRoot
                sNavCurrPath = "../Appfunc/havedone.aspx?tid=" & tid & "&repref=" & repref
                sNavPath = "../Appfunc/havedone.aspx?tid=0" & "&repref=" & repref
                iImg = imgType.wiHavedone
            End If
            If wiState = CESEnum_wiState.wiTodo OrElse wiState = CESEnum_wiState.wiHaveDone Then
                ' A parent is reused only when both the Menu value and the label match the
                ' previous item. It then reuses oWiNode, the parent made when the Menu value last
                ' changed. A new Menu value always creates and remembers a fresh parent.
                If sMenuPath = sMenuPathComp Then
                    If rtShortSrCurr <> rtShortSr Then
                        oSub = NewNode(root, rtShortSrCurr, sNavPath, iImg)
                    Else
                        oSub = oWiNode
                    End If
                Else
                    oSub = NewNode(root, rtShortSrCurr, sNavPath, iImg)
                    oWiNode = oSub
                End If

                ' Totals per label accumulate across consecutive items. Labels must arrive
                ' grouped, because a label reappearing after another one reaches Add with an
                ' existing key and throws.
                If wiState = CESEnum_wiState.wiTodo Then
                    If rtShortSrCurr <> rtShortSr Then
                        dicTotaltodo.Add(rtShortSrCurr, CType(oAllWi.Item(i).MenuPath, Integer))
                        dicTotaltodo.Add(rtShortSrCurr & "_readcount", readCount)
                    Else
                        If dicTotaltodo.ContainsKey(rtShortSrCurr) Then
                            totaltodo = dicTotaltodo.Item(rtShortSrCurr)
                            totaltodo = totaltodo + oAllWi.Item(i).MenuPath
                            dicTotaltodo.Item(rtShortSrCurr) = totaltodo

                            readCount = dicTotaltodo.Item(rtShortSrCurr & "_readcount") + readCount
                            dicTotaltodo.Item(rtShortSrCurr & "_readcount") = readCount
                        End If
                    End If
                End If
                oSub = NewNode(oSub, rtShortSrCurr, sNavCurrPath, iImg, , tid)
            Else
                ' Items in other states go straight under the root with their label doubled, as
                ' "X_X".
                oSub = NewNode(root, rtShortSrCurr & "_" & rtShortSrCurr, sNavCurrPath, iImg, , tid)
            End If

            If bIE Then
                If bHasGrp Then
                    oSub.SetAttribute("expand", IIf(wiState = CESEnum_wiState.wiTodo, "grpNode1", "grpNode2") & "_" & repref & "_" & tid)
                End If
            End If

            rtShortSr = rtShortSrCurr
            sMenuPathComp = sMenuPath
        Next

        For Each oKV As KeyValuePair(Of String, Integer) In dicTotaltodo
            oSub = CType(oTodoRoot.SelectSingleNode("menu[@text=" & RequestUrl_applyRules.XPathLiteral(oKV.Key) & "]"), XmlElement)
            If oSub IsNot Nothing Then
                oSub.SetAttribute("text", oSub.GetAttribute("text") & " (" & oKV.Value.ToString & ")")
                readCount = dicTotaltodo(oKV.Key & "_readcount")
                If readCount < oKV.Value Then
                    oSub.SetAttribute("img", "9")
                End If
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Adds every menu item except custom reports through addMenu, choosing icon and URL by item
    ''' type. It also records whether the user's default form is among the items. It returns False
    ''' after reporting a repository error.
    ''' </summary>
    Private Function showTree_tmp() As Boolean
        Dim sPName As String

        Dim sNavCurr As String

        Dim iImg As imgType

        '-----------------------------------------

        Dim oTmp As cMenus = New cMenus
        Dim Tmp As New cMenuRepo
        Tmp.Connect(thisConn.m_stateForEsCore3, "", "")
        oTmp = Tmp.GetAll(thisConn.m_stateForEsCore3.loginInfo.userId, thisConn.replacerId, False, Session("bannerId"))

        If Tmp.ErrNumber <> 0 Then errWindow.errDebug(Me, Tmp.ErrNumber, Tmp.ErrDescription, True) : Return False

        Dim bIsNewForm As Boolean = False
        ' The default form is looked for only when the request came from frameset.aspx (IndexOf >
        ' 0).
        If Request.UrlReferrer IsNot Nothing AndAlso Request.UrlReferrer.ToString.IndexOf("frameset.aspx") > 0 Then
            bIsNewForm = isNewForm()
        End If

        Dim iCount As Integer
        iCount = oTmp.Count

        Dim sBtFldDirectory As String
        Dim sFlagCurr As String

        Dim sOid As String
        Dim bHasG As Boolean
        Dim i As Integer
        Dim sExpandPara As String = ""
        For i = 0 To iCount - 1
            sExpandPara = ""
            Dim ftTmp As CESType_ESMenuItem = oTmp.Item(i)
            If ftTmp.ObjType = CESEnum_ObjType.esCustomReport Then Continue For
            sBtFldDirectory = ftTmp.MenuPath
            sFlagCurr = ftTmp.ItmType
            sPName = ftTmp.Name
            sOid = ftTmp.Id
            bHasG = ftTmp.HasGrp

            ' Items with groups pass their id as rtId, so addMenu gives them an expand attribute.
            If bHasG Then
                sExpandPara = sOid
            End If
            Select Case sFlagCurr
                Case "V"
                    iImg = imgType.rptQueryonly
                    sNavCurr = "../Appfunc/view.aspx?repref=" & sOid & "&name=" & Server.UrlEncode(sPName)
                Case "Q" 'queryOnly:
                    iImg = imgType.rptQueryonly
                    sNavCurr = "../Appfunc/main.aspx?repref=" & sOid & "&aepUrl=rcFrame.aspx&flag=" & sFlagCurr & "&isReadOnly=0"
                Case "TRW", "TW", "TRWC"    ''全可读写
                    iImg = imgType.report
                    sNavCurr = "../Appfunc/rcFrame.aspx?repref=" & sOid & "&flag=" & sFlagCurr
                Case "TR"   '只读
                    iImg = imgType.rptReadonly
                    sNavCurr = "../Appfunc/rcFrame.aspx?repref=" & sOid & "&flag=" & sFlagCurr
                Case "W"
                    iImg = imgType.word
                    sNavCurr = "../Appfunc/rcFrame.aspx?repref=" & sOid & "&flag=" & sFlagCurr
            End Select

            If ftTmp.ObjType = CESEnum_ObjType.BIDashBoard Then
                ' With m_DashBoardIdList "|3|7|", Id 7 is shown and Id 5 is skipped.
                If m_DashBoardIdList.IndexOf("|" & ftTmp.Id & "|") = -1 Or String.IsNullOrEmpty(m_BIUrl) Then
                    Continue For
                Else
                    iImg = imgType.biDashBoard
                    ' The "EsOuterLink,1," prefix makes showTree open the dashboard in a new
                    ' window, carrying the user's auth token and object id.
                    sNavCurr = "EsOuterLink,1," + m_BIUrl + "/Home/Board?QZToken=" + thisConn.m_stateForEsCore3.loginInfo.authToken + "&objId=" + sOid
                End If
            End If

            ' Passing flag "V" as isView makes addMenu write a grpNode3 expand value, so expanding
            ' it loads query data.
            addMenu(sBtFldDirectory, sPName, iImg, sNavCurr, sExpandPara, sFlagCurr = "V")
            If bIsNewForm AndAlso sOid = m_sNewRtId Then
                m_bExistNewForm = True
                m_sNewFormFlag = sFlagCurr
            End If
            ftTmp = Nothing
        Next i
        Return True
    End Function

    ''' <summary>
    ''' 检测层级显示菜单项
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ShowTree_OuterLink() As Boolean
        Dim sTmp As String = "http://"
        Dim oLinks As New ESOuterLinks
        Dim Tmp As ESOuterLinkRepo
        Dim roleslst As New ESUserRoles
        Dim RepoRoles As ESUserRoleRepo
        Dim sRoles As String = ""

        Try
            Tmp = New ESOuterLinkRepo
            Tmp.Connect(thisConn.m_stateForEsCore3, "", "")
            oLinks = Tmp.GetAll
            If Tmp.ErrNumber <> 0 Then errWindow.errDebug(Me, Tmp.ErrNumber, Tmp.ErrDescription, True) : Return False

            Dim j, k As Integer
            If oLinks.Count = 0 Then Return True

            Dim bRet As Boolean
            Dim sct As String
            Dim sUrl As String

            RepoRoles = New ESUserRoleRepo
            RepoRoles.Connect(thisConn.m_stateForEsCore3, "", "")
            roleslst = RepoRoles.GetList(thisConn.m_stateForEsCore3.loginInfo.userId, True, False)
            If RepoRoles.ErrNumber <> 0 Then errWindow.errDebug(Me, RepoRoles.ErrNumber, RepoRoles.ErrDescription, True) : Return False

            ' Role ids are wrapped in commas, roles 4 and 9 giving ",4,9,", so Contains(",4,")
            ' matches whole ids only.
            For j = 0 To roleslst.Count - 1
                sRoles = sRoles & IIf(sRoles = "", "," & roleslst(j).RoleId & ",", roleslst(j).RoleId & ",")
            Next
            Dim i As Integer
            Dim isViewAclIsNull As Boolean
            Dim deptId As Boolean
            For i = 0 To oLinks.Count - 1
                Dim olinksTmp As ESOuterLink = oLinks(i)
                If olinksTmp.IfShow Then
                    Dim oLink As ESOuterLink = oLinks.Item(i)
                    bRet = False
                    For k = 0 To oLinks.Item(i).Acl.Count - 1
                        ' A user with no roles is admitted by a RoleId 1 entry when it has no
                        ' departments, or when a user lookup for those departments includes this
                        ' user.
                        If roleslst.Count = 0 AndAlso oLinks.Item(i).Acl(k).RoleId = 1 Then
                            If String.IsNullOrEmpty(oLinks.Item(i).Acl(k).DeptIds) Then
                                bRet = True
                                Exit For
                            Else
                                Dim reposcri As New ESUserRepo
                                reposcri.Connect(thisConn.m_stateForEsCore3, "", "")

                                Dim users As ESUsers = reposcri.GetList("", 0, -1, oLinks.Item(i).Acl(k).DeptIds, False, "", False, 0, False)
                                If users.ContainsId(thisConn.m_stateForEsCore3.loginInfo.userId) Then
                                    bRet = True
                                    Exit For
                                End If
                            End If
                        End If
                        ' deptId is False when the user has no roles. Otherwise it is True when
                        ' the entry lists no departments, or when ",DeptIds," contains the first
                        ' role's UserDeptId.
                        deptId = If(Not roleslst.Count > 0 OrElse Not CBool(IIf(Not (oLinks.Item(i).Acl(k).DeptIds = ""), ("," & oLinks.Item(i).Acl(k).DeptIds & ",").Contains("," & roleslst.Item(0).UserDeptId & ","), True)), False, True)
                        ' A link is admitted when deptId holds and the entry's role is one of the
                        ' user's roles or is RoleId 1. The first matching entry ends the scan.
                        If sRoles.Contains("," & oLinks.Item(i).Acl(k).RoleId & ",") = True AndAlso Not deptId = False Then
                            bRet = True
                            Exit For
                        ElseIf oLinks.Item(i).Acl(k).RoleId = 1 AndAlso Not deptId = False Then
                            bRet = True
                            Exit For
                        End If
                    Next
                    If bRet Then
                        sTmp = ClearSpaceChar(oLink.Url)
                        If InStr(sTmp.ToLower, "http://") = 0 AndAlso InStr(sTmp.ToLower, "https://") = 0 Then
                            sTmp = "http://" & sTmp
                        End If
                        sUrl = sTmp & GetParas(sTmp, oLink.Paras)
                        ' IfOpen links get the EsOuterLink prefix, so showTree gives them a
                        ' new-window target.
                        If oLink.IfOpen = True Then
                            sUrl = "EsOuterLink,1," & sUrl
                        End If
                        addMenu(oLink.ClassFullName, oLink.Name, imgType.report, sUrl, "", False)
                    End If
                End If
                olinksTmp = Nothing
            Next
            ShowTree_OuterLink = True
        Catch oERR As Exception
            ' Any exception is rethrown as a plain Exception whose message is the original's full
            ' text, so its type is not kept.
            Throw (New Exception(oERR.ToString))
        End Try
    End Function

    ''' <summary>
    ''' True when the user option names a default form, whose id is then kept in m_sNewRtId.
    ''' </summary>
    Private Function isNewForm() As Boolean
        isNewForm = False
        Dim usrOption As CESType_UserOption = GetUserOption()
        If Not String.IsNullOrEmpty(usrOption.DftRtId) Then
            Me.m_sNewRtId = usrOption.DftRtId
            isNewForm = True
        End If
        Return isNewForm
    End Function

    ''' <summary>
    ''' Passes the default form id and its type code to client script. It runs only after
    ''' showTree_tmp found that form.
    ''' </summary>
    Private Sub scriptNewForm()
        Dim sScript As String

        sScript = "var ret=true;"
        sScript = sScript & "var rtId='" & m_sNewRtId & "';"
        sScript = sScript & "var newFormFlag='" & m_sNewFormFlag & "'"
        errWindow.innerScript(Me, sScript, "JavaScript", "showMsgClientScript", False, 1)
    End Sub

    Private Sub tvTreeView_TreeNodePopulate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles tvTreeView.TreeNodePopulate
        Dim sNodeValue As String = e.Node.Value
        Dim sPara As String
        Dim sPrm As String
        sPrm = sNodeValue.Split("|")(1)
        sPara = sNodeValue.Split("|")(0).Split("_")(0)
        ' Group nodes built by setGrpMenu attach under the node being expanded.
        m_oGrpRootNodes = e.Node.ChildNodes
        Dim iTabMode As Integer = sPara.Substring("grpNode".Length)
        Dim iWithFlow As Integer = iTabMode
        Dim bIsView As Boolean = iTabMode = 3
        ' A view is read as a flow-less source: withflow becomes 0 and bIsView carries the
        ' difference.
        If iTabMode = 3 Then iWithFlow = 0
        Dim sName As String = ""
        Dim iTaskId As Integer = 0
        If iWithFlow = 0 Then
            sName = sNodeValue.Split("|")(0).Split("_")(1)
        Else
            sName = sNodeValue.Split("|")(0).Split("_")(1)
            iTaskId = CType(sNodeValue.Split("|")(0).Split("_")(2), Integer)
        End If

        addGrpMenu(iWithFlow, bIsView, sName, iTaskId, sPrm)
    End Sub

    ''' <summary>
    ''' Loads the grouping recordset for a table or view and turns it into child nodes. A missing or
    ''' empty recordset leaves the expanded node without children.
    ''' </summary>
    Public Sub addGrpMenu(ByVal withflow As Integer, ByVal isView As Boolean, ByVal rtId As String, ByVal taskId As Integer, ByVal url As String)

        moRoot = m_oXml.CreateElement("TREENODES")

        Dim rs As IESRecordset
        If Not isView Then
            rs = GetTabRs(withflow, rtId, taskId)
        Else
            rs = GetViewRs(rtId)
        End If

        If rs Is Nothing Then Exit Sub
        If rs.rowCount = 0 Then Exit Sub

        setGrpMenu(moRoot, rs, isView, url)
    End Sub

    ''' <summary>
    ''' Uses only the first table returned for rtId and taskId. It returns Nothing when there is no
    ''' table or no row, and repository errors surface through Err.Raise.
    ''' </summary>
    Public Function GetTabRs(ByVal withFlow As Integer, ByVal rtId As String, ByVal taskId As Integer) As IESRecordset

        Dim oDataRepo As New cGetData
        oDataRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim rsTabs As IESRecordset
        Dim oTable As ESRtTable
        Dim oTables As ESRtTables
        If Not GetTabs_new_(Me, oTables, thisConn, rtId, taskId) Then Return Nothing
        If oTables.Count = 0 Then Return Nothing

        oTable = oTables.Item(0)
        Dim oRs As IESRecordset

        Dim sExpress = ""

        oRs = oDataRepo.GetGrpTree(oTable, thisConn.m_stateForEsCore3.loginInfo.userId, withFlow, taskId, "")
        If oDataRepo.ErrNumber Then
            Err.Raise(oDataRepo.ErrNumber, , oDataRepo.ErrDescription)
        End If
        If oRs Is Nothing OrElse oRs.rowCount = 0 Then Return Nothing

        Return oRs

    End Function

    ''' <summary>
    ''' Loads the query definition into moQry, which setGrpMenu needs later, then its data. rtId
    ''' must convert to Integer, and an empty result returns Nothing.
    ''' </summary>
    Public Function GetViewRs(ByVal rtId As String) As IESRecordset

        moQry = New cESQry()
        moQryRepo = New ESQryRepo()
        moQryRepo.Connect(thisConn.m_stateForEsCore3)
        moQry = moQryRepo.GetOne(CType(rtId, Integer), True, thisConn.m_stateForEsCore3.loginInfo.userId, True)
        Dim rs As IESRecordset
        Dim rowCount As Integer
        Dim sExpress As String = ""
        rs = moQryRepo.GetData(moQry, rowCount, sExpress, 0, 0, "", "")

        If moQryRepo.ErrNumber <> 0 Then
            Err.Raise(moQryRepo.ErrNumber, , moQryRepo.ErrDescription)
        End If
        If Not rs Is Nothing Then
            Return rs
        End If

    End Function

    ''' <summary>
    ''' grpAttrbute
    ''' name=groupname
    ''' value=filedId
    ''' </summary>
    ''' <param name="root"></param>
    ''' <param name="rs"></param>
    ''' <param name="isView"></param>
    ''' <param name="url"></param>
    ''' <remarks></remarks>
    Public Sub setGrpMenu(ByRef root As XmlElement, ByVal rs As IESRecordset, ByVal isView As Boolean, ByVal url As String)

        Dim col As Integer

        Dim fieldNames As String() ' 用于保存字段名
        Dim oNode As TreeNodeCollection
        Dim fieldName As String
        Dim fieldVal As String
        Dim sFldIds As String = ""
        Dim sFldVs As String = ""
        Dim sFldId As String = ""
        Dim sFldV As String = ""
        Dim totalCols As Integer = rs.fieldCount
        ReDim fieldNames(totalCols)
        Dim oHashTable As New Hashtable()
        ' Within a row, a level stops at the first empty value. For views it also stops at the
        ' first column that is not a group field of moQry.
        While Not rs.eof
            sFldId = ""
            sFldIds = ""
            sFldV = ""
            For col = 0 To totalCols - 1
                fieldName = rs.get_fieldName(col)
                If isView Then
                    If moQry.Fld(fieldName) Is Nothing Then
                        Exit For
                    ElseIf Not moQry.Fld(fieldName).IsGrp Then
                        Exit For
                    End If
                End If

                fieldVal = CType(rs.fields(col), String)
                If fieldVal.Length = 0 Then Exit For
                sFldVs = sFldId
                ' Keys use the values so far: row ("A","B") gives "|A" and then "|A|B", and sFldVs
                ' holds the parent key "|A".
                sFldId = sFldId & "|" & fieldVal
                fieldName = rs.get_fieldName(col)
                If isView Then
                    If moQry.Fld(fieldName) Is Nothing Then
                        Exit For
                    Else
                        ' View columns are identified as "F" plus the field id instead of their
                        ' column name.
                        fieldName = "F" & (moQry.Fld(fieldName).FldId.ToString)
                    End If
                End If
                ' Names and values are URL-encoded and each ends with "_$". The second level of
                ' ("A","B") with columns X and Y links to url&fldId=X_$Y_$&fldV=A_$B_$.
                sFldIds = sFldIds & Server.UrlEncode(fieldName) & "_$"
                sFldV = sFldV & Server.UrlEncode(fieldVal) & "_$"
                If Not oHashTable.Contains(sFldId) Then
                    ' The first column, or a parent key not yet registered, attaches the node to
                    ' the expanded node's children.
                    If sFldVs.Length <> 0 AndAlso oHashTable.Contains(sFldVs) Then
                        oNode = CType(oHashTable.Item(sFldVs), TreeNodeCollection)
                    Else
                        oNode = m_oGrpRootNodes
                    End If
                    oHashTable.Add(sFldId, NewGrpNode(oNode, fieldVal, url & "&fldId=" & sFldIds & "&fldV=" & sFldV))
                End If
            Next

            rs.MoveNext()
        End While


    End Sub

    ''' <summary>
    ''' Adds a folder-icon node that selects and expands, and returns its children so the next level
    ''' can attach there.
    ''' </summary>
    Function NewGrpNode(ByRef PNode As TreeNodeCollection, ByVal text As String, ByVal url As String) As TreeNodeCollection
        Dim oNode As New TreeNode()
        PNode.Add(oNode)
        oNode.Text = text
        oNode.NavigateUrl = url
        oNode.ImageUrl = "../images/i03.gif"
        oNode.SelectAction = TreeNodeSelectAction.SelectExpand
        Return oNode.ChildNodes
    End Function

    ''' <summary>
    ''' Adds one non-expandable child per es_dept row, with text deptName and value deptNo.
    ''' </summary>
    Sub PopulateCategories(ByVal node As TreeNode)
        Dim dsCategories As DataSet = RunQuery("select deptNo,deptName from es_dept")
        If dsCategories.Tables.Count > 0 Then
            For Each myRow As DataRow In dsCategories.Tables(0).Rows
                Dim tvNode As New TreeNode
                tvNode.Text = myRow("deptName").ToString()
                tvNode.Value = myRow("deptNo").ToString()
                tvNode.PopulateOnDemand = False
                tvNode.SelectAction = TreeNodeSelectAction.SelectExpand
                node.ChildNodes.Add(tvNode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A non-numeric node value parses to 0 for the category filter. Each product becomes a leaf
    ''' that does nothing when clicked.
    ''' </summary>
    Sub PopulateProducts(ByVal node As TreeNode)
        Dim lCategoryId As Long
        Long.TryParse(node.Value, lCategoryId)
        Dim dsProducts As DataSet = RunQuery("Select ProductName From Products Where CategoryID=" & lCategoryId)
        If dsProducts.Tables.Count > 0 Then
            For Each myRow As DataRow In dsProducts.Tables(0).Rows
                Dim tvNode As New TreeNode(myRow("ProductName").ToString())
                tvNode.PopulateOnDemand = False
                tvNode.SelectAction = TreeNodeSelectAction.None
                node.ChildNodes.Add(tvNode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills a DataSet from the query. On any error it writes a message to the response and returns
    ''' the empty DataSet, whose Tables.Count of 0 makes both callers add nothing.
    ''' </summary>
    Function RunQuery(ByVal QueryString As String) As DataSet
        Dim ConnectionString As String = "server=localhost;database=sample;" & _
            "Integrated Security=SSPI"
        Dim tvConnection As New SqlConnection(ConnectionString)
        Dim tvDS As New DataSet
        Try
            Dim tvAdapter As New SqlDataAdapter(QueryString, tvConnection)
            tvAdapter.Fill(tvDS)
            tvConnection.Close()
        Catch Ex As Exception
            If tvConnection.State = ConnectionState.Open Then
                tvConnection.Close()
            End If
            Response.Write("Unable to connect to the database.")
        End Try
        Return tvDS
    End Function


    ''' <summary>
    ''' Every caller reads the same session user-option object through this accessor.
    ''' </summary>
    Private Function GetUserOption() As CESType_UserOption
        Return thisConn.m_oUserOption
    End Function

End Class
End Namespace
