' Builds a tree of classes from the ESTmpClass records and shows it in tvTreeView. Page_Load
' copies the query-string class name and class id into hidden fields. TreeDBind then loads the
' records, creates oMenuRoot and passes each record to addMenu, which builds nested XML menu
' elements from the comma-separated path. ShowTree walks that XML recursively into TreeView nodes
' and selects the node whose NO attribute equals the requested class id. oXml and oMenuRoot are
' shared by these methods within one request.
Imports ESBasic
Imports ESBasic.Helpers
Imports ESCore3
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System

Namespace ESWeb10.ESWeb10
Public Class ShowRtClass
    Inherits ESBasePage
    Dim oXml As New System.Xml.XmlDocument
    ''' <summary>
    ''' Root of the menu hierarchy; it is created in TreeDBind and searched by addMenu through
    ''' XPath, so it must exist before addMenu runs.
    ''' </summary>
    Dim oMenuRoot As System.Xml.XmlElement

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Page.DataBind()
            Exit Sub
        End If
        If Not IsPostBack Then
            ' sRtClass is URL-decoded into hidRtCls, and sRtClassId is kept in hidTmpclassId,
            ' which ShowTree compares with each node's NO value.
            If Request.QueryString("sRtClass") <> "" Then
                hidRtCls.Text = Server.UrlDecode(Request("sRtClass").ToString)
            End If
            If Request.QueryString("sRtClassId") <> "" Then
                hidTmpclassId.Value = Request("sRtClassId").ToString
            End If
            Page.DataBind()
            TreeDBind(tvTreeView)
        End If
    End Sub

    Public Sub TreeDBind(ByRef Ctrv As TreeView)
        ' These settings always go to tvTreeView, whatever control is passed in; only a control
        ' whose ID is tvTreeView, in any case, gets filled, and any other ID falls through to the
        ' error at the end.
        With tvTreeView
            .Target = "main"
            .BorderColor = System.Drawing.Color.Blue
            .Nodes.Clear()
        End With
        With Ctrv
            Select Case .ID.ToLower
                Case "tvTreeView".ToLower
                    .Nodes.Clear()
                    Dim t As ESTmpClasss
                    Dim iCount As Integer
                    Try
                        Dim repo As New ESTmpClassRepo
                        repo.Connect(thisConn.m_stateForEsCore3, "", "")
                        t = repo.GetAll(0)
                        If repo.ErrNumber <> 0 Then
                            errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                            Exit Sub
                        End If
                        iCount = t.Count
                        ' With no records the tree stays empty and no error is shown.
                        If iCount = 0 Then Exit Sub
                        oMenuRoot = oXml.CreateElement("menus")
                        For i As Integer = 0 To t.Count - 1
                            With t.Item(i)
                                addMenu(.ClassName, .FullName, CStr(.ClassId))
                            End With
                        Next

                        ShowTree(tvTreeView.Nodes, oMenuRoot, hidRtCls.Text.Trim)

                    Catch ex As Exception
                        Throw New Exception(ex.ToString)
                    Finally
                        t = Nothing
                    End Try
                    Exit Sub
            End Select
        End With

        errWindow.errDebug(Me, -3000, PubWeb.rmFunc(mRm.GetString("S00108"), Ctrv.ID), True)
    End Sub

    Sub addMenu(ByVal sMenu As String, ByVal sFullDirectory As String, ByVal sId As String)
        If sMenu = "" Then
            sMenu = mRm.GetString("S00003") '"未知"
            sFullDirectory = sMenu
        End If

        ' A class whose name already appears anywhere in the hierarchy is not added again. For
        ' example, after FullName "A,B,C" with id 7 creates A, B and C, a later record named B
        ' with FullName "A,B" and id 3 finds B and adds nothing.
        Dim oMenu As System.Xml.XmlElement = oMenuRoot.SelectSingleNode("descendant::menu[@text=" & XPathLiteral(sMenu) & "]")
        If oMenu Is Nothing Then
            ' A path without a comma becomes a top-level element whose ID is the path and whose NO
            ' is the record id.
            If sFullDirectory.IndexOf(",") < 0 Then
                Dim oChild As System.Xml.XmlElement = oXml.CreateElement("menu")
                oMenuRoot.AppendChild(oChild)
                oChild.SetAttribute("text", sMenu)
                oChild.SetAttribute("ID", sFullDirectory)
                oChild.SetAttribute("NO", sId)
                oMenu = oChild
            Else
                ' Each segment is looked up among the children of the previous level and created
                ' only when missing, so paths that share a prefix share elements. Every element
                ' created here, intermediate levels included, gets the whole path as ID and this
                ' record's id as NO.
                Dim arr As Object, subNm As String
                arr = sFullDirectory.Split(","c)
                For i As Integer = 0 To UBound(arr)
                    subNm = arr(i)
                    If i = 0 Then
                        Dim oChild As System.Xml.XmlElement = oMenuRoot.SelectSingleNode("menu[@text=" & XPathLiteral(subNm) & "]")
                        If oChild Is Nothing Then
                            oChild = oXml.CreateElement("menu")
                            oMenuRoot.AppendChild(oChild)
                            oChild.SetAttribute("text", subNm)
                            oChild.SetAttribute("ID", sFullDirectory)
                            oChild.SetAttribute("NO", sId)
                        End If
                        oMenu = oChild
                    Else
                        Dim oChild As System.Xml.XmlElement = oMenu.SelectSingleNode("menu[@text=" & XPathLiteral(subNm) & "]")
                        If oChild Is Nothing Then
                            oChild = oXml.CreateElement("menu")
                            oMenu.AppendChild(oChild)
                            oChild.SetAttribute("text", subNm)
                            oChild.SetAttribute("ID", sFullDirectory)
                            oChild.SetAttribute("NO", sId)
                        End If
                        oMenu = oChild
                    End If
                Next
            End If
        End If
    End Sub

    Private Function XPathLiteral(ByVal s As String) As String
        If s Is Nothing Then s = ""
        ' Picks a quote character the text does not contain; when both kinds are present it splits
        ' at the single quotes, so O'Brien "x" becomes concat('O',"'",'Brien "x"').
        If s.IndexOf("'"c) < 0 Then Return "'" & s & "'"
        If s.IndexOf(""""c) < 0 Then Return """" & s & """"
        Return "concat('" & s.Replace("'", "',""'"",'") & "')"
    End Function

    Sub ShowTree(ByVal nodes As TreeNodeCollection, ByVal oMenuRoot As System.Xml.XmlElement, ByVal sTid As String)
        If oMenuRoot.ChildNodes.Count = 0 Then Return
        Dim oNew As TreeNode
        For Each oMenu As System.Xml.XmlElement In oMenuRoot.ChildNodes
            oNew = New TreeNodeEx
            oNew.Text = oMenu.GetAttribute("text")
            nodes.Add(oNew)
            If Not oMenu.GetAttribute("NO") Is Nothing Then
                ' The value joins both attributes, so NO 7 and ID A,B,C give 7|A,B,C.
                ' String.Compare is case-sensitive here, so the requested id must match exactly
                ' for the node to be selected.
                oNew.Value = oMenu.GetAttribute("NO") & "|" & oMenu.GetAttribute("ID")
                If String.Compare(oMenu.GetAttribute("NO"), hidTmpclassId.Value) = 0 Then oNew.Selected = True
            End If
            ' Children are added recursively under the new node, which keeps the XML nesting in
            ' the tree.
            If oMenu.ChildNodes.Count > 0 Then
                ShowTree(oNew.ChildNodes, oMenu, sTid)
            End If
        Next
    End Sub

    Sub doCancel()
        errWindow.innerScript(Me, "doCancel();", "JavaScript", "doCancel", False, 1)
    End Sub

End Class
End Namespace
