''' <summary>
''' Keeps the Office ribbon in step with an XML description of the add-in's controls, using three
''' cooperating classes. CustomUiBuilder produces the ribbon XML. It reads a stored document, can
''' move it to the 2009/07 namespace and append context menus, resolves numeric labels through
''' string resources, and routes images to a getImage callback. It also emits dynamic menu XML on
''' request. RibbonMenuRefresher turns bars, top menus and groups of built-in Excel controls into
''' invalidation requests, finding nodes through CustomUIState. RibbonController holds the IRibbonUI
''' passed to SetRibbonUi and ignores every request until that call has run.
''' </summary>
Class RibbonMenuRefresher

    ''' <summary>
    ''' Bars 2 to 4 are not covered by the 0 To 1 loop in RefreshBars, so they are refreshed through
    ''' these separate entries, each of which invalidates the node and its direct children.
    ''' </summary>
    Friend Shared Sub RefreshBar2()


        Dim topNode As Xml.XmlElement
        topNode = CustomUIState.getNode("Bar_2")
        RefreshElementTree(topNode)

    End Sub
    Friend Shared Sub RefreshBar3()

        Dim topNode As Xml.XmlElement
        topNode = CustomUIState.getNode("Bar_3")
        RefreshElementTree(topNode)

    End Sub
    Friend Shared Sub RefreshBar4()


        Dim topNode As Xml.XmlElement
        topNode = CustomUIState.getNode("Bar_4")
        RefreshElementTree(topNode)

    End Sub

    ''' <summary>
    ''' The number is concatenated into the id, giving "TopMenu_3", and InvalidateControlById then
    ''' decides whether it is a custom or a built-in control.
    ''' </summary>
    Friend Shared Sub RefreshTopMenu3()
        RibbonController.InvalidateControlById("TopMenu_" & 3)
    End Sub

    Friend Shared Sub RefreshTopMenu2()
        RibbonController.InvalidateControlById("TopMenu_" & 2)

    End Sub

    ''' <summary>
    ''' When the ribbon flag is off, the empty id makes InvalidateControlById invalidate the whole
    ''' ribbon, and none of the per-node steps below run.
    ''' </summary>
    Friend Shared Sub RefreshTopMenu()

        Dim controlNode As Xml.XmlElement
        If Not TextUtil.RibbonEnabled Then
            RibbonController.InvalidateControlById("")
            Exit Sub
        End If

        'Lang
        controlNode = CustomUIState.getNode("TopMenu_1")
        RefreshElementTree(controlNode)
        'Ribbonkomponenten
        controlNode = CustomUIState.getNode("Menu_33")
        RefreshElementTree(controlNode)
        'Esc
        RefreshBars()
        'Excel
        groupDisableTabs()

    End Sub

    ''' <summary>
    ''' Each id goes through InvalidateControlById, which sends it to InvalidateControlMso unless
    ''' CustomUIState holds a node with that id, so every built-in tab is refreshed one at a time.
    ''' </summary>
    Private Shared Sub groupDisableTabs()
        'deve pulire solo quello che metto io altrimenti cancello le modfiche fatte da altri plug-in (esempio autocad mapping)
        RibbonController.InvalidateControlById("TabHome")
        RibbonController.InvalidateControlById("TabInsert")
        RibbonController.InvalidateControlById("TabPageLayoutExcel")
        RibbonController.InvalidateControlById("TabFormulas")
        RibbonController.InvalidateControlById("TabData")
        RibbonController.InvalidateControlById("TabReview")
        RibbonController.InvalidateControlById("TabView")
        RibbonController.InvalidateControlById("TabDeveloper")
        RibbonController.InvalidateControlById("TabAddIns")
    End Sub

    ''' <summary>
    ''' The bounds 0 To 1 give two passes, refreshing Bar_0 and Bar_1 only.
    ''' </summary>
    Friend Shared Sub RefreshBars()

        If Not TextUtil.RibbonEnabled Then
            RibbonController.InvalidateControlById("")
            Exit Sub
        End If
        Dim il As Integer
        For il = 0 To 1
            RefreshBar(il)

        Next

    End Sub

    ''' <summary>
    ''' The index is appended to "Bar_", so 5 looks up "Bar_5", and no range check is made here.
    ''' </summary>
    Friend Shared Sub RefreshBar(ByVal btmIndex As Integer)
        Dim cmd As Xml.XmlElement
        cmd = CustomUIState.getNode("Bar_" & btmIndex)
        RefreshElementTree(cmd)
    End Sub

    ''' <summary>
    ''' Invalidates the element itself and then each direct child; grandchildren are not visited.
    ''' </summary>
    Friend Shared Sub RefreshElementTree(ByVal cmd As Xml.XmlElement)

        RibbonController.InvalidateElement(cmd)

        'e sui sui figli
        If Not cmd.HasChildNodes Then Exit Sub
        Dim subNode As Xml.XmlElement

        For Each subNode In cmd.ChildNodes
            RibbonController.InvalidateElement(subNode)
        Next
    End Sub

    Friend Shared Sub RefreshControl(ByVal es_buttonId As String)
        RibbonController.InvalidateControlById(es_buttonId)
    End Sub

    ''' <summary>
    ''' Built-in paste commands and galleries are refreshed one id at a time; with the ribbon flag
    ''' off, each call falls back to a full Invalidate.
    ''' </summary>
    Friend Shared Sub InvalidatePasteMenu()
        RibbonController.InvalidateControlById("Paste")
        RibbonController.InvalidateControlById("PasteMenu")
        RibbonController.InvalidateControlById("PasteGallery")
        RibbonController.InvalidateControlById("PasteGalleryMini")
        RibbonController.InvalidateControlById("PasteSpecialDialog")
        RibbonController.InvalidateControlById("PasteFormulas")
        RibbonController.InvalidateControlById("PasteNoBorders")
        RibbonController.InvalidateControlById("PasteTranspose")
        RibbonController.InvalidateControlById("PasteLink")
        RibbonController.InvalidateControlById("PasteAsHyperlink")
        RibbonController.InvalidateControlById("PasteAsPicture")
        RibbonController.InvalidateControlById("PastePictureLink")
        RibbonController.InvalidateControlById("PasteValues")
    End Sub

    Friend Shared Sub InvalidateSheetMenu()
        RibbonController.InvalidateControlById("SheetInsert")
        RibbonController.InvalidateControlById("SheetDelete")
        RibbonController.InvalidateControlById("SheetRename")
        RibbonController.InvalidateControlById("SheetMoveOrCopy")
        RibbonController.InvalidateControlById("SheetHide")
        RibbonController.InvalidateControlById("SheetUnhide")
        RibbonController.InvalidateControlById("VisualBasic")
        RibbonController.InvalidateControlById("MacroPlay")
        RibbonController.InvalidateControlById("MacroRecord")
        RibbonController.InvalidateControlById("MacroSecurity")
        RibbonController.InvalidateControlById("ControlsGallery")
        RibbonController.InvalidateControlById("DesignMode")
        RibbonController.InvalidateControlById("ControlProperties")
        RibbonController.InvalidateControlById("ViewCode")
        RibbonController.InvalidateControlById("SheetProtect")
        RibbonController.InvalidateControlById("Lock")
        ' The id chosen here matches BuildCustomUiXml, which renames ReviewProtectWorkbook to
        ' ReviewProtectWorkbookMenu in the XML when the ribbon flag is off.
        If Not TextUtil.RibbonEnabled Then
            RibbonController.InvalidateControlById("ReviewProtectWorkbookMenu")
        Else
            RibbonController.InvalidateControlById("ReviewProtectWorkbook")
        End If
        RibbonController.InvalidateControlById("ReviewShareWorkbook")
        RibbonController.InvalidateControlById("ReviewProtectAndShareWorkbook")
        RibbonController.InvalidateControlById("ReviewAllowUsersToEditRanges")


    End Sub

End Class


Class CustomUiBuilder

    ''' <summary>
    ''' The result is built in fixed steps: read the stored XML, apply text substitutions while it
    ''' is still a string, parse it, then rewrite label and image attributes on the DOM and
    ''' serialize it back.
    ''' </summary>
    Friend Shared Function BuildCustomUiXml() As String


        Dim ss As String = CustomUIState.readFile("CustomUI")
        If Not TextUtil.RibbonEnabled Then
            'tutto sulla tab ES
            ss = ss.Replace("ReviewProtectWorkbook", "ReviewProtectWorkbookMenu")
        End If

        If TextUtil.RibbonEnabled Then

            '
            'Sostituzione di namespace e inserimento menu contestuali
            '

            'Ribbon
            'Namespace update
            Dim nodesNsFormat As String = "http://schemas.microsoft.com/office/{0}/customui"
            ' Formatting the shared template gives the 2006/01 and 2009/07 customUI namespaces;
            ' contextMenus exist only in the 2009/07 schema, so the namespace swap and the menu
            ' insertion are done together.
            Dim nodesNsOld As String = String.Format(nodesNsFormat, "2006/01")
            Dim nodesNsNew As String = String.Format(nodesNsFormat, "2009/07")

            'Shape Menu
            Dim tOutCAct As String = _
                "<contextMenu idMso=""ContextMenuShape"">" & _
                "<menuSeparator id=""Sep_s" & 70 & """ insertBeforeMso=""Cut""/>" & _
                "<button id=""Menu_Shape_" & 70 & """ label=""28878"" tag=""addAct"" getVisible=""getVisible"" insertBeforeMso=""Cut"" onAction=""Button_Click"" />" & _
                "<button id=""Menu_Shape_" & 71 & """ label=""28879"" tag=""allAct"" getVisible=""getVisible""  insertBeforeMso=""Cut"" onAction=""Button_Click"" />" & _
                "<menuSeparator id=""Sep_s" & 71 & """ insertBeforeMso=""Cut""/>" & _
                "</contextMenu>"

            'Immagine
            Dim tOutCImg As String = _
                "<contextMenu idMso=""ContextMenuPicture"">" & _
                "<menuSeparator id=""Sep_p" & 70 & """ insertBeforeMso=""Cut""/>" & _
                "<button id=""Menu_Picture_" & 70 & """ label=""28878"" tag=""addAct"" getVisible=""getVisible"" insertBeforeMso=""Cut"" onAction=""Button_Click"" />" & _
                "<button id=""Menu_Picture_" & 71 & """ label=""28879"" tag=""allAct"" getVisible=""getVisible"" insertBeforeMso=""Cut"" onAction=""Button_Click"" />" & _
                "<menuSeparator id=""Sep_p" & 71 & """ insertBeforeMso=""Cut""/>" & _
                "</contextMenu>"

            'Pacchetto menu
            Dim Out As String = String.Format("<contextMenus>{0}{1}</contextMenus>", tOutCAct, tOutCImg)


            ss = ss.Replace(nodesNsOld, nodesNsNew)
            ' The context menus are placed just before the closing tag, making them the last
            ' children of customUI.
            ss = ss.Replace("</customUI>", Out & "</customUI>")
        End If

        Dim xDoc As New Xml.XmlDocument
        ' LoadXml throws on malformed input, so any bad text produced by the string substitutions
        ' fails here.
        xDoc.LoadXml(ss)

        ' Only elements with a non-empty label match, because the != test is false for elements
        ' that have no label attribute.
        Dim nodesLabel As Xml.XmlNodeList = xDoc.DocumentElement.SelectNodes(".//*[@label!='']")

        Dim strRibbonLabel As String = ""
        Dim node As Xml.XmlElement
        For Each node In nodesLabel
            strRibbonLabel = node.GetAttribute("label")
            ' This substring replacement runs before the numeric test, so a label of 28863 is
            ' looked up as R28800.
            strRibbonLabel = strRibbonLabel.Replace("28863", "28800") 'menu  - idi
            ' Only labels that parse as numbers are resolved, with an R prefix, so 28878 becomes
            ' the resource R28878; text labels stay as they are.
            If IsNumeric(strRibbonLabel) Then
                strRibbonLabel = ResourceExternal.LoadResString("R" & strRibbonLabel)
                node.SetAttribute("label", strRibbonLabel)
            End If
        Next

        Dim nodesImage As Xml.XmlNodeList
        ' The built-in image name is kept in _imageMso and imageMso is removed, because the schema
        ' lets a control carry either imageMso or getImage but not both.
        If TextUtil.UseCustomImages Then
            nodesImage = xDoc.DocumentElement.SelectNodes(".//*[@imageMso!='']")

            Dim node1 As Xml.XmlElement
            For Each node1 In nodesImage
                node1.SetAttribute("_imageMso", node1.Attributes("imageMso").Value)
                node1.SetAttribute("getImage", "getImage")
                node1.RemoveAttribute("imageMso")
            Next
        End If

        ' Without custom images, only elements whose imageMso is 'AiImg' are routed to getImage,
        ' and their image name is dropped rather than kept.
        If Not TextUtil.UseCustomImages Then
            nodesImage = xDoc.DocumentElement.SelectNodes(".//*[@imageMso='AiImg']")

            Dim node1 As Xml.XmlElement
            For Each node1 In nodesImage
                node1.SetAttribute("getImage", "getImage")
                node1.RemoveAttribute("imageMso")
            Next
        End If

        BuildCustomUiXml = xDoc.OuterXml

    End Function

    Friend Shared Function GetReportsMenuXml() As String
        GetReportsMenuXml = groupLoadDynamicMenu(CESEnum_TopMenu.Reports)
    End Function

    Friend Shared Function GetDesignMenuXml() As String
        GetDesignMenuXml = groupLoadDynamicMenu(CESEnum_TopMenu.Design)
    End Function

    ''' <summary>
    ''' Returns an empty string when CustomUIState has no node for the menu; otherwise each child
    ''' element becomes an optional separator followed by one button, all inside a 2006/01-namespace
    ''' menu element.
    ''' </summary>
    Private Shared Function groupLoadDynamicMenu(ByVal topMenuIndex As CESEnum_TopMenu) As String

        Dim strMenu As String = ""
        Dim node As Xml.XmlElement = CustomUIState.getDynamicMenuNode(topMenuIndex)
        If node Is Nothing Then Return strMenu

        Dim strOnAction As String = ""
        Dim strRibbonLabel As String = ""
        strMenu = "<menu xmlns=""http://schemas.microsoft.com/office/2006/01/customui"">" & vbCrLf

        For Each subnode As Xml.XmlElement In node.ChildNodes
            With subnode

                ' Only the presence of beginGroup is tested, not its value; a child with id Menu_5
                ' gets a separator with id SepMenu_5.
                If Not .Attributes.GetNamedItem("beginGroup") Is Nothing Then 'Tag "group"
                    strMenu = strMenu & "<menuSeparator id=""Sep" & .GetAttribute("id") & """ />" & vbCrLf
                End If

                ' Ids containing "Menu_" take their label from a resource keyed "R" plus the
                ' attribute "Label" (capital L, since XML attribute names are case-sensitive);
                ' other ids use that attribute as written.
                If .GetAttribute("id").Contains("Menu_") Then
                    strRibbonLabel = ResourceExternal.LoadResString("R" & .GetAttribute("Label"))
                Else
                    strRibbonLabel = .GetAttribute("Label")
                End If

                strOnAction = .GetAttribute("onAction")

                ' The tip attribute picks one of three templates; caseSaveAs and caseCopyNew bind
                ' both getEnabled and getVisible to the getVisible callback and copy the tip into
                ' the tag.
                If .GetAttribute("tip") = "caseSaveAs" Then
                    strMenu = strMenu + "<button id=""" & .GetAttribute("id") & """ label=""" & strRibbonLabel & """  getEnabled=""getVisible"" getVisible=""getVisible"" tag=""caseSaveAs"" imageMso=""FileSaveAs"" onAction=""" + strOnAction + """ />" + vbCrLf
                ElseIf .GetAttribute("tip") = "caseCopyNew" Then
                    strMenu = strMenu + "<button id=""" & .GetAttribute("id") & """ label=""" & strRibbonLabel & """  getEnabled=""getVisible"" getVisible=""getVisible"" tag=""caseCopyNew"" imageMso=""Copy"" onAction=""" + strOnAction + """ />" + vbCrLf
                Else
                    strMenu = strMenu + "<button id=""" & .GetAttribute("id") & """ label=""" & strRibbonLabel & """  onAction=""" + strOnAction + """ />" + vbCrLf
                End If

            End With
        Next

        strMenu = strMenu & "</menu>"
        groupLoadDynamicMenu = strMenu

    End Function

End Class

Class RibbonController

    ''' <summary>
    ''' Stays Nothing until SetRibbonUi is called, and each method below exits early while it is
    ''' Nothing.
    ''' </summary>
    Private Shared m_ribbonUI As Microsoft.Office.Core.IRibbonUI

    Friend Shared Sub SetRibbonUi(ByVal rUi As Microsoft.Office.Core.IRibbonUI)
        m_ribbonUI = rUi
    End Sub

    ''' <summary>
    ''' With custom images on, or with the ribbon flag on, tab_0 is activated through a late-bound
    ''' ActivateTab call made through CObj; otherwise a key sequence is sent to the active ribbon
    ''' tab through KeyboardHelper.
    ''' </summary>
    Friend Shared Sub ActivateFirstTab()
        If m_ribbonUI Is Nothing Then Exit Sub
        If Not TextUtil.UseCustomImages Then
            If Not m_ribbonUI Is Nothing AndAlso TextUtil.RibbonEnabled Then
                CObj(m_ribbonUI).ActivateTab("tab_0")
            Else
                KeyboardHelper.SendKeys(KeyboardHelper.KeyTarget.kActiveRibbonTab, "%S{F6}", Nothing)
            End If
        Else
            CObj(m_ribbonUI).ActivateTab("tab_0")
        End If
    End Sub

    ''' <summary>
    ''' Ids found in CustomUIState go to InvalidateControl as the add-in's own controls, and any
    ''' other id, such as "TabHome", goes to the late-bound InvalidateControlMso; an empty id or the
    ''' flag being off invalidates the whole ribbon.
    ''' </summary>
    Friend Shared Sub InvalidateControlById(ByVal es_buttonId As String)
        If m_ribbonUI Is Nothing Then Exit Sub
        If TextUtil.RibbonEnabled AndAlso Not String.IsNullOrEmpty(es_buttonId) Then
            Dim controlNode = CustomUIState.getNode(es_buttonId)
            If (Not controlNode Is Nothing) Then
                m_ribbonUI.InvalidateControl(es_buttonId)
            Else
                'Office
                CObj(m_ribbonUI).InvalidateControlMso(es_buttonId)
            End If
        Else
            m_ribbonUI.Invalidate()
        End If
    End Sub

    'Chiama l'invalidate del controllo
    Friend Shared Sub InvalidateElement(ByVal cmd As Xml.XmlElement)

        If m_ribbonUI Is Nothing Then Exit Sub

        ' No CustomUIState lookup is made here, so the element's id attribute is always sent to
        ' InvalidateControl as a custom control while the ribbon flag is on.
        If TextUtil.RibbonEnabled Then
            m_ribbonUI.InvalidateControl(cmd.GetAttribute("id"))
        Else
            m_ribbonUI.Invalidate()
        End If

    End Sub

End Class
