' Serves a popup for choosing print templates. Page_Load reads row, Ids, Names and tmpName from
' the query string and puts them in hidden fields and the text box. It then calls BuildTree and
' showData, in that order. BuildTree turns each template class's comma-separated full path into an
' XML tree of Templete elements, then copies that tree into the TreeView and selects the folder
' named by m_sFolderSelected. showData builds a table of the user's templates, shows only those in
' the selected folder, and checks each template whose name appears in Names. m_sFolderSelected
' must be set before BuildTree runs, because showTree reads it.
Option Explicit On

Imports ESBasic.Owner

Imports ESCal3
Imports ESCalCln10
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Xml

Namespace ESWeb10.ESWeb10
''' <summary>
''' 用于弹出窗口，选择模板
''' </summary>
''' <remarks>用于打印模板</remarks>
Partial Public Class frmSelectTmp
    Inherits ESBasePage

    Private thisstyle As inc.styleInfo
    Private keyStyle As inc.esKeyNameForGet
    ''' <summary>
    ''' The document is used only to create elements; m_oMenuRoot and its children are never added
    ''' to it as a child.
    ''' </summary>
    Dim m_oXml As New XmlDocument
    Dim m_oMenuRoot As XmlElement
    ''' <summary>
    ''' Holds the folder name from tmpName for this request. showTree compares node text against it
    ''' to choose the selected node.
    ''' </summary>
    Dim m_sFolderSelected As String = ""


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        ' Binding is skipped when mRm is Nothing, since binding expressions on the page may read
        ' resource strings from it.
        If mRm Is Nothing = False Then
            Page.DataBind()
        End If


        If Not Page.IsPostBack Then
            Dim sRow As String
            If Request.QueryString("row") Is Nothing = False Then
                sRow = CStr(Request.QueryString.Item("row"))
            Else
                sRow = ""
            End If

            Dim sSelectedIds As String
            If Request.QueryString("Ids") Is Nothing = False Then
                sSelectedIds = CStr(Request.QueryString.Item("Ids"))
            Else
                sSelectedIds = ""
            End If


            Dim sSelectedNames As String
            If Request.QueryString("Names") Is Nothing = False Then
                ' Names and tmpName are URL-decoded, while row and Ids are used exactly as
                ' received.
                sSelectedNames = CStr(Server.UrlDecode(Request.QueryString.Item("Names")))
            Else
                sSelectedNames = ""
            End If

            If Request.QueryString("tmpName") Is Nothing = False Then
                m_sFolderSelected = CStr(Server.UrlDecode(Request.QueryString.Item("tmpName")))
            Else
                m_sFolderSelected = ""
            End If

            hidRow.Value = sRow
            hidIds.Value = sSelectedIds

            txtNames.Text = sSelectedNames

            BuildTree()
            showData(sSelectedIds, sSelectedNames, m_sFolderSelected)


        End If
    End Sub

    Private Sub showData(ByVal sTmpIds As String, ByVal sTmpNames As String, ByVal sTmp As String)

        Dim oTmps As New cTmps
        Dim oTmpRepo As New cTmpRepo
        Try
            oTmpRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oTmps = oTmpRepo.GetAll(thisConn.m_stateForEsCore3.loginInfo.userId, 0, False, False)
            ' With no templates, the Sub returns before the table is built, so divTmps gets no
            ' table and no header row.
            If oTmps.Count = 0 Then
                Exit Sub
            End If
            Dim i As Integer
            Dim sClassName As String
            Dim sName As String
            Dim sFullName As String
            'checkbox
            'Name Remark
            Dim oTable As New HtmlTable
            oTable.ID = "TbTmps"
            oTable.CellPadding = 0
            oTable.CellSpacing = 0
            oTable.Attributes.Add("onclick", "SetTmps()")
            Dim oRow As HtmlTableRow = New HtmlTableRow()
            Dim j As Integer

            ' Each row has four cells: a checkbox, the hidden RtId, the hidden ClassName and the
            ' visible RtName. The header row uses the same layout.
            For j = 0 To 3
                Dim cell As New HtmlTableCell
                oRow.Cells.Add(cell)
            Next

            oRow.Cells(0).InnerHtml = mRm.GetString("S00426")
            oRow.Cells(1).Style.Add("display", "none")
            oRow.Cells(2).Style.Add("display", "none")
            oRow.Cells(3).InnerHtml = mRm.GetString("S00589")
            oTable.Rows.Add(oRow)

            For i = 0 To oTmps.Count - 1
                sClassName = oTmps.Item(i).ClassName
                sName = oTmps.Item(i).RtName
                sFullName = oTmps.Item(i).ClassFullName
                ' Every template is shown when no folder is chosen or the root label is chosen.
                ' Otherwise sTmp must match whole comma-separated segments of ClassFullName. For
                ' "A,B,C", the string ",A,B,C," contains ",B," and ",A,B,", so "B" and "A,B"
                ' match, but "AB" does not.
                If (sTmp = "" Or sTmp = mRm.GetString("S00107")) Or (sTmp <> "" And InStr("," & oTmps.Item(i).ClassFullName & ",", "," & sTmp & ",") > 0) Then
                    oRow = New HtmlTableRow()
                    For j = 0 To 3
                        Dim cell As New HtmlTableCell
                        oRow.Cells.Add(cell)
                    Next
                    Dim oCheckBox As New HtmlInputCheckBox()
                    oRow.Cells(0).Controls.Add(oCheckBox)
                    oRow.Cells(0).Width = "40px"
                    oRow.Cells(1).InnerText = oTmps.Item(i).RtId
                    oRow.Cells(1).Style.Add("display", "none")
                    oRow.Cells(2).InnerText = oTmps.Item(i).ClassName
                    oRow.Cells(2).Style.Add("display", "none")

                    oRow.Cells(3).InnerText = oTmps.Item(i).RtName
                    oRow.Cells(3).Width = "400px"
                    ' This is a substring test on the raw Names string, so with Names "Invoice2" a
                    ' template named "Invoice" is also checked.
                    If InStr(sTmpNames, oTmps.Item(i).RtName) > 0 Then
                        CType(oRow.Cells(0).Controls(0), HtmlInputCheckBox).Checked = True
                    End If
                    oTable.Rows.Add(oRow)
                End If
            Next

            divTmps.Controls.Add(oTable)

        Catch ex As Exception
            ' The new exception's message is the full ex.ToString text, which includes the inner
            ' stack trace.
            Throw (New Exception(ex.ToString))
        Finally
            oTmps = Nothing

        End Try


    End Sub

    Private Sub BuildTree()
        Dim oTmpClasss As New ESTmpClasss
        Dim oClassRepo As New ESTmpClassRepo
        Dim bConnected As Boolean
        Try
            oClassRepo.Connect(thisConn.m_stateForEsCore3)
            bConnected = True
            '子节点
            oTmpClasss = oClassRepo.GetAll(0)
            ' When no classes exist, the TreeView gets no nodes, not even the root.
            If oTmpClasss.Count = 0 Then
                Exit Sub
            End If
            m_oMenuRoot = m_oXml.CreateElement("Templets")
            Dim I As Integer
            For I = 0 To oTmpClasss.Count - 1
                With oTmpClasss.Item(I)
                    addMenu(.ClassName, .FullName)
                End With
            Next
            Dim tn As New TreeNode
            ' The root label is the same resource string that showData treats as "show all", so
            ' choosing the root lists every template.
            tn.Text = mRm.GetString("S00107")
            tn.Expanded = True
            ' The root is selected only when no folder came in tmpName; otherwise showTree selects
            ' the matching node.
            If String.IsNullOrEmpty(m_sFolderSelected) Then
                tn.Selected = True


            End If

            tvTreeView.Nodes.AddAt(0, tn)
            showTree(tvTreeView.Nodes(0).ChildNodes, m_oMenuRoot)

        Catch ex As Exception
            Throw (New Exception(ex.ToString))

        Finally

        End Try
    End Sub

    Private Sub addMenu(ByVal sMenu As String, ByVal sFullDirectory As String)
        ' A class with no name is filed under the S00003 label as both its name and its path, so
        ' it becomes a top-level folder.
        If sMenu = "" Then
            sMenu = CStr(mRm.GetString("S00003"))
            sFullDirectory = sMenu
        End If


        Dim atemp As [Object]
        Dim i As Integer
        ' This is reached only when the name is set but the path is empty; the name then becomes a
        ' direct child of the root.
        If sFullDirectory = "" Then
            '根目录下的节点
            Dim oNode As XmlElement = NewNode(m_oMenuRoot, sMenu)
            Exit Sub
        End If
        ' Each path segment is one level. "Sales,Invoice" finds or makes Sales under the root,
        ' then Invoice under Sales, so shared prefixes reuse existing nodes. The class name itself
        ' is not used when a path is present.
        atemp = sFullDirectory.Split(","c)
        Dim FatherNode As XmlElement
        Dim PrevNode As XmlElement
        Dim NodeText As String
        For i = 0 To UBound(atemp)
            NodeText = CStr(atemp(i))
            If i = 0 Then
                PrevNode = FindChildNode(m_oMenuRoot, NodeText)
                If PrevNode Is Nothing Then
                    PrevNode = NewNode(m_oMenuRoot, NodeText)
                End If
                FatherNode = PrevNode
            Else

                PrevNode = FindChildNode(FatherNode, NodeText)
                If PrevNode Is Nothing Then
                    PrevNode = NewNode(FatherNode, NodeText)
                End If
                FatherNode = PrevNode
            End If
        Next
    End Sub

    Private Function FindChildNode(ByVal PNode As XmlElement, ByVal text As String) As XmlElement
        For Each oChild As XmlNode In PNode.ChildNodes
            Dim oElem As XmlElement = TryCast(oChild, XmlElement)
            ' Only direct children are searched, and the first Templete whose text matches exactly
            ' is returned.
            If oElem IsNot Nothing AndAlso oElem.Name = "Templete" AndAlso oElem.GetAttribute("text") = text Then
                Return oElem
            End If
        Next
        Return Nothing
    End Function

    Private Function NewNode(ByRef PNode As XmlElement, ByVal text As String) As XmlElement
        Dim rtn As XmlElement = CType(m_oXml.CreateElement("Templete"), XmlElement)
        ' The element is attached to its parent before the text attribute is set; FindChildNode
        ' reads that attribute on later calls.
        PNode.AppendChild(rtn)
        rtn.SetAttribute("text", text)
        Return rtn
    End Function

    Public Sub showTree(ByVal nodes As TreeNodeCollection, ByVal oMenuRoot As XmlElement)
        Dim oTmp As XmlElement
        If oMenuRoot.ChildNodes.Count = 0 Then
            Exit Sub
        End If
        ' The loop walks the XML tree depth-first, adding each element as a TreeNode and recursing
        ' into its children. The cast to XmlElement holds because NewNode appends only elements.
        For Each oTmp In oMenuRoot.ChildNodes
            Dim tn As New TreeNode
            tn.Text = oTmp.GetAttribute("text")
            nodes.Add(tn)
            ' String.Compare here is case-sensitive, so tmpName must match the folder text exactly
            ' for the node to be selected and its parents expanded.
            If String.Compare(tn.Text, m_sFolderSelected) = 0 Then

                tn.Selected = True
                publicCls.ExpandNodeParantAll(tn)

            Else
                tn.Expanded = False
            End If
            If oTmp.ChildNodes.Count > 0 Then
                showTree(tn.ChildNodes, oTmp)
            End If
        Next
    End Sub


End Class
End Namespace
